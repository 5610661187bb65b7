' Stand-in for the AppProp COM components (there is no COM here). CreateObject builds the
' class name "AppProp" & product suffix & company name & ".clsInit"; the company name of the
' program's assembly is MailService. Only the members that the program calls are here.

Namespace AppProp
    Public Class clsInitBase
        Public DealerId, DealerName, ContactNumber, ContactMailId, Website, HelpDocumentLink, ShortName As String

        Public Sub Class_Initialize()
        End Sub

        Public ReadOnly Property IsDealerShipProgram As Boolean
            Get
                Return True
            End Get
        End Property

        ' Keeps the seven dealer values it is given.
        Public Sub OverRideDealerContactInfo(ByVal dealerID As String, ByVal dealerName As String, ByVal contactNumber As String, ByVal contactMailId As String, ByVal dealerWebsite As String, ByVal dealerHelpDocumentLink As String, ByVal dealerShortName As String)
            Me.DealerId = dealerID
            Me.DealerName = dealerName
            Me.ContactNumber = contactNumber
            Me.ContactMailId = contactMailId
            Me.Website = dealerWebsite
            Me.HelpDocumentLink = dealerHelpDocumentLink
            Me.ShortName = dealerShortName
        End Sub
    End Class
End Namespace

Namespace AppPropRetailMailService
    Public Class clsInit : Inherits AppProp.clsInitBase : End Class
End Namespace
Namespace AppPropFNBMailService
    Public Class clsInit : Inherits AppProp.clsInitBase : End Class
End Namespace
Namespace AppPropDistMailService
    Public Class clsInit : Inherits AppProp.clsInitBase : End Class
End Namespace
Namespace AppPropNTMailService
    Public Class clsInit : Inherits AppProp.clsInitBase : End Class
End Namespace
Namespace AppPropMailService
    Public Class clsInit : Inherits AppProp.clsInitBase : End Class
End Namespace
