' Creates a late-bound application-properties COM object chosen by product name and the assembly's
' company name. When that object reports a dealership program, it passes it dealer contact values
' read from an auth.cfg INI file. The file's folder comes from the registry or from the product
' folder. INI values are read through the kernel32 GetPrivateProfileString call, and the product
' folder is derived from the application's base directory.
Imports System.Text
Imports System.IO

Module modApplicationPropertyInit_dotNet
    Public objAP As Object
    Private regKey As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Drops the last five characters of the base directory, so "X\binn\" becomes "X\", the folder
    ''' where localdata.ini and auth.cfg are looked up.
    ''' </summary>
    Private prodpath As String = System.AppDomain.CurrentDomain.BaseDirectory.Substring(0, System.AppDomain.CurrentDomain.BaseDirectory.Length - 5)
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
       ByVal lpKeyName As String, _
       ByVal lpDefault As String, _
       ByVal lpReturnedString As StringBuilder, _
       ByVal nSize As Integer, _
       ByVal lpFileName As String) As Integer
    Public Sub InitApplicationPrep(ByVal propProdName As Object)
        Dim companyName As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).CompanyName)
        Dim Dealerprodname As String
        Dim ClassNameSuffix As String = ""
        Dealerprodname = ""
        ' The match ignores case. For example, "DE6" gives suffix "Dist" and dealer name "DE"; an
        ' unlisted name leaves both empty.
        Select Case propProdName.ToString.ToUpper
            Case "RPOS7"
                ClassNameSuffix = "Retail"
                Dealerprodname = "RPOS7"
            Case "RPOS6", "RPOS6.5", "RPOS"
                ClassNameSuffix = "FNB"
                Dealerprodname = "RPOS6"
            Case "DE", "DE6"
                ClassNameSuffix = "Dist"
                Dealerprodname = "DE"
            Case "NT"
                ClassNameSuffix = "NT"
                Dealerprodname = "NT"

        End Select
        ' The ProgID is built from the suffix and the company name in the executing assembly's
        ' file version info; Class_Initialize is called before any other member is used.
        objAP = CreateObject("AppProp" & ClassNameSuffix & companyName & ".clsInit")
        objAP.Class_Initialize()

        ' Dealer details are overridden only when the created object reports a dealership program.
        If objAP.IsDealerShipProgram Then
            OverRideDealerinfo(Dealerprodname)
        End If
    End Sub
    Public Sub DestroyApplicationPrep()
        objAP = Nothing
    End Sub
    Public Function GetPrdName_AppProperty() As String
        Return readIniValue(prodpath & "\localdata.ini", "LOCAL", "ProductName")
    End Function
    ''' <summary>
    ''' A value of localdata.ini in the product folder.
    ''' </summary>
    Public Function getLocalData(ByVal key As String, ByVal section As String) As String
        Return readIniValue(prodpath & "\localdata.ini", section, key)
    End Function
    Private Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim buffer As New StringBuilder(255)
        Dim Size As Integer
        ' The buffer is padded to 255 spaces and its capacity is passed as the size; a missing key
        ' returns the "" default, which the Trim reduces to an empty string.
        buffer.Append(Space(255))
        Size = buffer.Capacity
        If key.ToUpper = "PASSWORD" Then key = "pwassword"

        GetPrivateProfileString(section, key, "", buffer, Size, iniPath)
        Return Trim(Left(buffer.ToString, Size))
    End Function
    Public Sub OverRideDealerinfo(ByVal pname As String)
        Dim companyname As String = Trim(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).CompanyName)
        Dim Authpath As String = ""
        Dim dealerID As String
        Dim dealerName As String
        Dim contactNumber As String
        Dim contactMailId As String
        Dim dealerWebsite As String
        Dim dealerHelpDocumentLink As String
        Dim dealerShortName As String

        ' An empty name reads auth.cfg from the product folder; the listed names read their
        ' install folder from a value under HKCU\Software\<company>.
        If pname = "" Then
            Authpath = prodpath & "\auth.cfg"
        ElseIf pname = "RPOS7" Then
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If Not regKey Is Nothing Then Authpath = regKey.GetValue("RPOS7PATH") & "\auth.cfg"

        ElseIf pname = "RPOS6" Then
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If Not regKey Is Nothing Then Authpath = regKey.GetValue("RPOSPATH") & "\auth.cfg"

        ElseIf pname = "NT" Then
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If Not regKey Is Nothing Then Authpath = regKey.GetValue("NTPATH") & "\auth.cfg"

        ElseIf pname = "DE" Then
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If Not regKey Is Nothing Then Authpath = regKey.GetValue("DEPATH") & "\auth.cfg"
        End If
        ' regKey is module-level and is closed after each lookup.
        If Not regKey Is Nothing Then regKey.Close()

        ' If no path was resolved, for example because the key is missing or the name is unlisted,
        ' Authpath stays "" and nothing is overridden.
        If File.Exists(Authpath) Then
            dealerID = readIniValue(Authpath, "DEALER", "DealerId")
            dealerName = readIniValue(Authpath, "DEALER", "DealerName")
            contactNumber = readIniValue(Authpath, "DEALER", "ContactNumber")
            contactMailId = readIniValue(Authpath, "DEALER", "ContactMailId")
            dealerWebsite = readIniValue(Authpath, "DEALER", "Website")
            dealerHelpDocumentLink = readIniValue(Authpath, "DEALER", "HelpDocumentLink")
            dealerShortName = readIniValue(Authpath, "DEALER", "ShortName")

            ' All seven values come from the DEALER section, and keys that are absent are passed
            ' as empty strings.
            objAP.OverRideDealerContactInfo(dealerID, dealerName, contactNumber, contactMailId, dealerWebsite, dealerHelpDocumentLink, dealerShortName)
        End If
    End Sub
End Module
