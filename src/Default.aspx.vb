''' <summary>
''' Answers a posted RFC 3161 time-stamp request. Page_Load reads the raw request body and passes it
''' through the default TSR property to a late-bound COM object created with the page. That object
''' returns the reply bytes and reports the key type used. TSR copies the object's error text into
''' LastErrorString, which Page_Load writes as plain text when no bytes come back. RootURL reads and
''' writes a registry setting and makes it end with a slash.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

   ''' <summary>
   ''' 0 = Unknown, 1 = RSA, 2 = DSA, 3 = ECDSA 4 = None or unknown
   ''' </summary>
   Public TimeStampType As Integer = 0
   Public LastErrorString As String = ""
   ''' <summary>
   ''' Created from a ProgID each time the page instance is constructed; its members are late-bound,
   ''' so TSR, LastErrorString and TimeStampType are resolved only at run time.
   ''' </summary>
   Private pfx As Object = CreateObject("Selravio.Pfx")
   Public Overloads ReadOnly Property LastSelravioError() As String
      Get
         On Error Resume Next
         Return LastErrorString
      End Get
   End Property

   ''' <summary>
   ''' ROOT URL properly with //server/ or http://server/....
   ''' The beginning WITHOUT the application Name, with trailing / 
   ''' </summary>
   Public Overloads Property RootURL() As String
      Get
         On Error Resume Next
         Dim h As String = CStr(PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\WebServer", "RootURL", False))
         If InStr(h, "/") = 0 Then h = ""
         If h <> "" Then
            If Right(h, 1) <> "/" Then h = h + "/"
         End If
         If InStr(h, "/") = 0 Then h = ""
         ' A fixed internal address is rewritten to a fixed host name, the same substitution the
         ' setter applies before storing.
         If InStr(h, "10.10.10.30") > 0 Then h = Replace(h, "10.10.10.30", "card.selravio.example")
         Err.Clear()
         Return h
      End Get
      Set(value As String)
         On Error Resume Next
         Dim curVal As String = Trim(LCase(PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\WebServer", "RootURL", False)))
         If curVal <> "" Then
            If Right(curVal, 1) <> "/" Then curVal = curVal + "/"
         End If
         If InStr(curVal, "/") = 0 Then curVal = ""
         If value <> "" Then
            If InStr(LCase(value), "http") > 0 Then
               If InStr(LCase(value), "/") > 0 Then
                  value = Left(value, value.Length - Len(Split(value, "/")(UBound(Split(value, "/")))))
                  ' Writes only when nothing is stored or the trimmed, lowercased value differs,
                  ' so setting the same root again causes no write.
                  If curVal = "" Or LCase(Trim(value)) <> curVal Then
                     If Trim(value) <> "" Then
                        If InStr(LCase(value), "http") > 0 Then
                           If InStr(LCase(value), "/") > 0 Then
                              If InStr(curVal, "/") = 0 Then curVal = ""
                              If Right(value, 1) <> "/" Then value = value + "/"
                              If InStr(value, "10.10.10.30") > 0 Then value = Replace(value, "10.10.10.30", "card.selravio.example")
                              ' Only values containing "http" and a slash reach this write;
                              ' anything else is ignored, and a failing write is swallowed.
                              PlainHelper.RegistryValueHKLM_and_HKCU("Software\Selravio\WebServer", "RootURL", False) = value
                           End If
                        End If
                     End If
                  End If
               End If
            End If
         End If
         Err.Clear()
      End Set
   End Property
   ''' <summary>
   ''' Return a binary of the Timestamp response, the property TimeStampType is set as well
   ''' </summary>
   ''' <param name="Postedbinary">binary to sign</param>
   ''' <param name="RemoteAddress">Remote address, Usually omited</param>
   ''' <param name="RemoteHost">Remote host, Usually omited</param>
   ''' <param name="UserAgent">Usually omited</param>
   ''' <value>Timestampdata</value>
   ''' <returns>Timestampresponse</returns>
   Default Public Overloads ReadOnly Property TSR(ByVal Postedbinary() As Byte _
   , Optional ByVal RemoteAddress As String = "" _
   , Optional ByVal RemoteHost As String = "" _
   , Optional ByVal UserAgent As String = "") As Byte()
      Get
         On Error Resume Next
         Dim re() As Byte = {}
         ' State on both this page and the COM object is reset so a previous call's error or key
         ' type is not reported again.
         pfx.LastErrorString = ""
         pfx.TimeStampType = 0
         LastErrorString = ""
         If RemoteAddress = "" Then
            RemoteAddress = Request.ServerVariables("remote_addr")
         End If
         If RemoteHost = "" Then
            RemoteHost = Request.ServerVariables("remote_host")
         End If
         If UserAgent = "" Then
            UserAgent = Request.ServerVariables("http_user_agent")
         End If
         If Postedbinary.Length > 0 Then
            pfx.TimeStampType = 0
            ' If this call raises, On Error Resume Next skips the assignment, re stays the empty
            ' array, and the object's error text is copied below.
            re = pfx.TSR(Postedbinary, RemoteAddress, RemoteHost, UserAgent)
            Me.TimeStampType = pfx.TimeStampType
            ' More than 10 bytes counts as a reply, with error text copied only if an error was
            ' raised; 10 bytes or fewer count as failure, though those bytes are still returned.
            If re.Length > 10 Then
               If Err.Number <> 0 Then
                  LastErrorString = pfx.LastErrorString
               End If
            Else
               LastErrorString = pfx.LastErrorString
            End If
         Else
            If Trim(LastErrorString) = "" Then LastErrorString = "Posted binary empty"
         End If
         Err.Clear()
         Return re
      End Get
   End Property

   ''' <summary>
   ''' The posted TimeStampReq is answered with its TimeStampResp, or with LastSelravioError as text
   ''' </summary>
   Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      Dim re() As Byte = TSR(Request.BinaryRead(Request.TotalBytes))
      If re.Length > 0 Then
         Response.ContentType = "application/timestamp-reply"
         Response.BinaryWrite(re)
      Else
         Response.ContentType = "text/plain"
         Response.Write(LastSelravioError)
      End If
   End Sub

   ''' <summary>
   ''' Maps each character through Asc to its ANSI code page value; a slot whose CByte fails stays
   ''' 0, and an empty string yields a zero-length array.
   ''' </summary>
   Private Function StrToByteArray(ByVal str As String) As Byte()
      On Error Resume Next
      Dim returnByteArray(str.Length - 1) As Byte
      For i As Long = 0 To str.Length - 1
         returnByteArray(i) = CByte(Asc(Mid(str, i + 1, 1)))
      Next
      Err.Clear()
      Return returnByteArray
   End Function

End Class
