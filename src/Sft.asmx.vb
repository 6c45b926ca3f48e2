' Exposes a JSON web service in which each web method runs the same pipeline. It finds the
' caller's IP address, grants the current Windows identity full control on ManSftPath and on the
' application folder, and appends a line to the request log. It then hands the call to a new
' SftUtils instance, reads the stream that comes back, and writes that text unchanged to the HTTP
' response as UTF-8 JSON. The helper methods at the end hold the shared steps. The user and
' password arguments are never written to the log, and other secret fields are masked.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Sft_WSDL_Libs
Imports System.Web
Imports System.Web.Script.Services
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal


Imports System.Reflection


<System.Web.Services.WebService(Namespace:="http://www.w3.org/2001/XMLSchema")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
Public Class Sft
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Takes the root of the drive holding the system directory and appends ManSft\. For example, a
    ''' SystemDirectory of C:\Windows\System32 gives C:\ and then C:\ManSft\. The trailing backslash
    ''' lets callers append relative names such as WSDL\WSDL_Requests.log directly.
    ''' </summary>
    Public Shared ReadOnly ManSftPath As String = IO.Path.GetPathRoot(Environment.SystemDirectory & IO.Path.DirectorySeparatorChar) & "ManSft\"

    ''' <summary>
    ''' The method returns nothing through the service's return value. Instead, the JSON built by
    ''' SftUtils is written straight to the response with an explicit content type, and every web
    ''' method below works the same way.
    ''' </summary>
    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub LoadSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String, ByVal strFact As String, ByVal strFactDateBegin As String, ByVal strFactDateEnd As String, ByVal strReadBkFile As String)
        Dim strIpAddress As String
        Try
            ' GetIpAddress throws when the address cannot be parsed or the DNS lookup fails. The
            ' request still goes ahead, logged with an empty address.
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ' Runs before the log write, so the access rule on ManSftPath, which its subfolders
        ' inherit, is already in place when WSDL\WSDL_Requests.log is appended.
        ChangeFolderPerms()
        ' The log line carries the method name and the non-credential arguments, joined with " //
        ' ".
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strDBDate & " // " & strFact & " // " & strFactDateBegin & " // " & strFactDateEnd & " // " & strReadBkFile, strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.LoadSale(user, password, strDBDate, strFact, strFactDateBegin, strFactDateEnd, strIpAddress, strReadBkFile)
        Dim strResult As String = ""
        ' Reads the whole SftUtils result into memory. Closing the reader also closes the stream
        ' it wraps.
        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        ' ContentType is set before Write so the client receives the text as UTF-8 JSON.
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub SaveSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String, ByVal strDSet As String, ByVal strBK As String, ByVal strDwn As String, ByVal strInvR As String, ByVal folFix As String, ByVal lastFol As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' The data set argument is logged as the literal word DataSet rather than its contents.
        ' folFix and lastFol are passed on but not logged.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strDBDate & " // DataSet // " & strBK & " // " & strDwn & " // " & strInvR, strIpAddress)
        Dim sftutils As New SftUtils()
        ' The argument order here differs from this method's signature: strBK and the IP address
        ' come before strDSet.
        Dim streamResult As System.IO.Stream = sftutils.SaveSale(user, password, strDBDate, strBK, strIpAddress, strDSet, strDwn, strInvR, folFix, lastFol)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub CleanUpSales(ByVal user As String, ByVal password As String, ByVal strDBDates As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' strDBDates is the only argument logged, exactly as received.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strDBDates, strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.CleanUpSales(user, password, strDBDates, strIpAddress)
        Dim strResult As String = ""
        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub BkSale(ByVal user As String, ByVal password As String, ByVal strDBDate As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strDBDate, strIpAddress)
        Dim sftutils As New SftUtils()
        ' This hands the single date and the caller's address to SftUtils.BKSale.
        Dim streamResult As System.IO.Stream = sftutils.BKSale(user, password, strDBDate, strIpAddress)
        Dim strResult As String = ""
        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub UpdateData(ByVal user As String, ByVal password As String, ByVal PdvSvr As String, ByVal PdvUsr As String, ByVal PdvPas As String, ByVal FacSvr As String, ByVal FacUsr As String, ByVal FacPas As String, ByVal FacLic As String, ByVal PortHf As String, ByVal PortTS As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' PdvPas and FacPas are replaced by *** in the log line. The other connection settings are
        ' logged in signature order.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, PdvSvr & " // " & PdvUsr & " // *** // " & FacSvr & " // " & FacUsr & " // *** // " & FacLic & " // " & PortHf & " // " & PortTS, strIpAddress)
        Dim sftutils As New SftUtils()
        ' The caller's IP address goes last, after all the settings received.
        Dim streamResult As System.IO.Stream = sftutils.UpdateData(user, password, PdvSvr, PdvUsr, PdvPas, FacSvr, FacUsr, FacPas, FacLic, PortHf, PortTS, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub RequestData(ByVal user As String, ByVal password As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' There are no arguments beyond the credentials, so the parameter field of the log line is
        ' empty.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, "", strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.RequestData(user, password, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub RequestRfc(ByVal user As String, ByVal password As String, ByVal strFactDateBegin As String, ByVal strFactDateEnd As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' Only the date range is logged, and it is passed on as the strings received.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strFactDateBegin & " // " & strFactDateEnd, strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.RequestRfc(user, password, strFactDateBegin, strFactDateEnd, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub UpdateEmailData(ByVal user As String, ByVal password As String, ByVal EmailAccount As String, ByVal EmailPassword As String, ByVal EmailServer As String, ByVal EmailPort As String, ByVal EmailSSL As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' EmailPassword is replaced by the marker **PassWord**, which follows EmailAccount with no
        ' separator between them.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, EmailAccount & "**PassWord** // " & EmailServer & " // " & EmailPort & " // " & EmailSSL, strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.UpdateEmailData(user, password, EmailAccount, EmailPassword, EmailServer, EmailPort, EmailSSL, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub RequestEmailData(ByVal user As String, ByVal password As String, ByVal strType As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' strType is the only argument logged.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strType, strIpAddress)
        Dim sftutils As New SftUtils()
        Dim streamResult As System.IO.Stream = sftutils.RequestEmailData(user, password, strType, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    <WebMethod()>
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)>
    Public Sub SendBKSaleFile(ByVal user As String, ByVal password As String, ByVal strEmailTo As String, ByVal strDBDate As String, ByVal strF As String, ByVal strSucName As String, ByVal bolInvR As String)
        Dim strIpAddress As String
        Try
            strIpAddress = GetIpAddress()
        Catch ex As Exception
            strIpAddress = String.Empty
        End Try
        ChangeFolderPerms()
        ' bolInvR is passed on as a string but left out of the log line.
        WriteRequestLog(System.Reflection.MethodInfo.GetCurrentMethod.Name, strEmailTo & " // " & strDBDate & " // " & strF & " // " & strSucName, strIpAddress)
        Dim sftutils As New SftUtils()
        ' This web method's work is done by SftUtils.SendEmailSale.
        Dim streamResult As System.IO.Stream = sftutils.SendEmailSale(user, password, strEmailTo, strDBDate, strF, strSucName, bolInvR, strIpAddress)
        Dim strResult As String = ""

        Dim objReader As New StreamReader(streamResult)
        strResult = objReader.ReadToEnd()
        objReader.Close()
        streamResult.Close()
        HttpContext.Current.Response.ContentType = "application/json;charset=utf-8"
        HttpContext.Current.Response.Write(strResult)
    End Sub

    ''' <summary>
    ''' Applies Change_Perms first to ManSftPath and then to the folder that MapPath(".") resolves
    ''' for the current request. Each call swallows its own errors, so a failure on the first does
    ''' not stop the second.
    ''' </summary>
    Public Sub ChangeFolderPerms()
        Change_Perms(ManSftPath)
        Change_Perms(HttpContext.Current.Server.MapPath("."))

    End Sub

    ''' <summary>
    ''' Returns the client's address as text, preferring IPv4. An IPv6 address is resolved through
    ''' DNS and replaced by the first IPv4 address in the resulting host entry, if there is one.
    ''' </summary>
    Public Function GetIpAddress() As String
        Dim strIPAddress As String = HttpContext.Current.Request.UserHostAddress
        ' With no host address the result is Nothing. WriteRequestLog then fails on PadLeft, and
        ' because it catches everything it writes no line.
        If strIPAddress Is Nothing Then
            Return Nothing
        End If

        ' Convert To IPAddress
        Dim ipAddress As IPAddress = Nothing
        ' If parsing fails, ipAddress stays Nothing and the next line throws
        ' NullReferenceException. The web methods catch that and use an empty address instead.
        IPAddress.TryParse(strIPAddress, ipAddress)
        If (ipAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6) Then
            Dim hostEntry As System.Net.IPHostEntry = Dns.GetHostEntry(ipAddress)
            ' When FirstOrDefault finds no IPv4 entry it returns Nothing, and If then keeps the
            ' original IPv6 address.
            ipAddress = If(hostEntry.AddressList.FirstOrDefault(Function(x) x.AddressFamily = AddressFamily.InterNetwork), ipAddress)
        End If
        Return ipAddress.ToString()
    End Function

    ''' <summary>
    ''' Appends one line per request to WSDL\WSDL_Requests.log under ManSftPath, creating the file
    ''' if it is missing but not the WSDL folder. The whole body is inside a Try, so a logging
    ''' failure never stops a request.
    ''' </summary>
    Public Sub WriteRequestLog(ByVal strMethod As String, ByVal strParams As String, ByVal strIpAddress As String)
        Try
            ' The timestamp has seven fractional-second digits, separated from the seconds by a
            ' colon rather than a dot.
            Dim strFecha As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fffffff")
            Dim objWriterL = New StreamWriter(ManSftPath & "WSDL\WSDL_Requests.log", True)
            objWriterL.WriteLine(strFecha & " >> /> " & strIpAddress.PadLeft(16, " "c) & " -- " & strMethod & " -- " & strParams)
            objWriterL.Close()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Grants the named account or group full control on FolderPath, inherited by subfolders and
    ''' files. Every error, including an unknown name or missing rights to change the ACL, is
    ''' swallowed.
    ''' </summary>
    Public Sub Change_Perms_v1(ByVal group As String, ByVal FolderPath As String)
        Try
            ' Get a FileSecurity object that represents the 
            ' current security settings.
            Dim DirectoryInfo = New DirectoryInfo(FolderPath)

            Dim dSecurity = DirectoryInfo.GetAccessControl()
            dSecurity.AddAccessRule(New FileSystemAccessRule(group, FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
            DirectoryInfo.SetAccessControl(dSecurity)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Grants the process's current Windows identity full control on FolderPath, inherited by all
    ''' subfolders and files, but only after checking that the identity name maps to a security
    ''' identifier. Any error is swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Public Sub Change_Perms(ByVal FolderPath As String)
        Try
            Dim _GrupoNames() As String = {WindowsIdentity.GetCurrent().Name}
            Dim PrimaryGrupo As String = Nothing
            Dim dSecurity As DirectorySecurity
            For Each _PrimaryGrupoCandidate As String In _GrupoNames
                Try
                    ' Translate throws IdentityNotMappedException when the name has no SID. The
                    ' SID itself is not used; only the fact that translation succeeded matters.
                    Dim sid = DirectCast(New NTAccount(_PrimaryGrupoCandidate).Translate(GetType(SecurityIdentifier)), SecurityIdentifier)
                    ' Yes!
                    PrimaryGrupo = _PrimaryGrupoCandidate
                    ' The first name that maps wins, and later candidates are not tried.
                    Exit For
                Catch e As IdentityNotMappedException
                    ' No!
                End Try
            Next

            ' If no candidate mapped, the folder is left untouched.
            If PrimaryGrupo Is Nothing Then
                Exit Sub
            End If

            Dim DirectoryInfo = New DirectoryInfo(FolderPath)

            ' The new rule is added to the rules read from the folder, so existing entries are
            ' kept when the ACL is written back.
            dSecurity = DirectoryInfo.GetAccessControl()
            dSecurity.AddAccessRule(New FileSystemAccessRule(PrimaryGrupo, FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
            DirectoryInfo.SetAccessControl(dSecurity)

        Catch ex As Exception
        End Try
    End Sub

End Class
