Imports System.Runtime.CompilerServices

''' <summary>
''' Wraps PlainHelper and StringModule calls in On Error Resume Next. A failing call skips its
''' Return, and the caller gets the type's default (Nothing, 0 or False) instead of an exception.
''' </summary>
Public Class PlainHelperThreadSafe
   ''' <summary>
   ''' Create a MD5 string
   ''' </summary>
   Public Shared Function GenerateMD5_HEX(strSource As String) As String
      ' Unlike the other members, this one has no error handler, so exceptions from the hash reach
      ' the caller.
      Err.Clear()
      Return PlainHelper.GenerateMD5_HEX(strSource)
   End Function
   ''' <summary>
   ''' Char is 0..9  Then return true
   ''' </summary>
   Public Shared ReadOnly Property IsNumberChar(ToCheck As Char) As Boolean
      Get
         On Error Resume Next
         Return PlainHelper.IsNumberChar(ToCheck)
      End Get
   End Property

   Public Shared ReadOnly Property IsElevated As Boolean
      Get
         On Error Resume Next
         Return PlainHelper.IsElevated
      End Get
   End Property
   ''' <summary>
   ''' Write s Value as/to Event Viewer
   ''' </summary>
   ''' <param name="Value">Text to log</param>
   ''' <param name="AModule">Default is Selravio</param>
   ''' <param name="EType">Default is Information</param>
   ''' <param name="EventID">Default is 0</param>
   Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
      On Error Resume Next
      ' The managed thread id prefix separates entries written by concurrent requests.
      PlainHelper.WriteEventLog(CStr(Threading.Thread.CurrentThread.ManagedThreadId) & ": " & Value, AModule, EType, EventID)
      Err.Clear()
   End Sub
   ''' <summary>
   ''' Schreibt als Event, sofern die Meldung wichtig ist
   ''' </summary>
   Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
      On Error Resume Next
      Dim mustDo As Boolean = False
      If Trim(Value) <> "" Then
         If EventID < 1000 Then mustDo = True
         If EventID = 5011 Then mustDo = True
         ' Case-insensitive match on the phrase exactly as spelled here.
         If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then mustDo = True
         If EventID = 9001 Then mustDo = True
         If EventID = 9002 Then mustDo = True
         If EventID = 5050 Then mustDo = True
         If mustDo Then
            PlainHelper.WriteEventLog(CStr(Process.GetCurrentProcess().Id) & ":" & CStr(Threading.Thread.CurrentThread.ManagedThreadId) & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
         End If
      End If
      Err.Clear()
   End Sub
   ''' <summary>
   ''' String to double
   ''' </summary>
   Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
      On Error Resume Next
      Return PlainHelper.Str2Double(InputString, Trouble)
   End Function


   Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
      On Error Resume Next
      Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)
   End Function

   ''' <summary>
   ''' Ein GUID liefern
   ''' </summary>
   Public Shared ReadOnly Property GUIDstr As String
      Get
         On Error Resume Next
         Return PlainHelper.GUIDstr
      End Get
   End Property
   ''' <summary>
   ''' Registry Lesen bzw. Schreiben
   ''' </summary>
   Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
      Get
         On Error Resume Next
         Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
      End Get
      Set(ByVal value As String)
         ' The setter has no error handler, so a failed registry write reaches the caller.
         PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
      End Set
   End Property
   ''' <summary>
   ''' From "AQI" to  "1A0". Both strings!!
   ''' </summary>
   Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
      On Error Resume Next
      Return StringModule.Base64ToHEX(Base64Number)
   End Function

   ''' <summary>
   ''' From "AQI" to byteArray
   ''' </summary>
   Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()
      On Error Resume Next
      Return StringModule.Base64ToBA(Base64Number)
   End Function


   ''' <summary>
   ''' From "AQI" to 1A0
   ''' </summary>
   Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Long
      On Error Resume Next
      Return StringModule.Base64ToInteger(Base64Number)
   End Function
   ''' <summary>
   ''' Returns Seconds from midnight
   ''' </summary>
   Public Shared ReadOnly Property SecondsFromMidnight As Long
      Get
         On Error Resume Next
         Return PlainHelper.SecondsFromMidnight
      End Get
   End Property
#Region "Logfile schreiben" 'NOTE: Logfiles
   ''' <summary>
   ''' Write s String to a logfile. Default Path is c:\log
   ''' </summary>
   ''' <param name="was">Was soll geloggt werden</param>
   ''' <param name="LogPath">Without \ and : it becomes part of the file name; the folder is always c:\log</param>
   Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
      On Error Resume Next
      Dim LogFile As String
      Dim isLS As String = ""
      Dim retval As Boolean = True
      LogFile = ""
      If LogPath <> "" Then
         If InStr(LogPath, "\") = 0 Then
            If InStr(LogPath, ":") = 0 Then
               isLS = LogPath
               LogPath = ""
            End If
         End If
      End If
      ' Any path passed in is discarded here; only a plain name survives, as the suffix.
      LogPath = "c:\log"
      If LogPath <> "" And Trim(was) <> "" Then
         was = CStr(SecondsFromMidnight) + ": " + was
         If Right(LogPath, 1) <> "\" Then LogPath = LogPath + "\"
         If Not System.IO.Directory.Exists(LogPath) Then
            System.IO.Directory.CreateDirectory(LogPath)
         End If
         If System.IO.Directory.Exists(LogPath) Then
            If Right(LogPath, 1) <> "\" Then LogPath = LogPath + "\"
            If Trim(isLS) = "" Then
               ' One file per process and thread, so concurrent threads never append to the same
               ' file.
               LogFile = LogPath & CStr(Process.GetCurrentProcess().Id) & "_" & CStr(Threading.Thread.CurrentThread.ManagedThreadId) & ".txt"
            Else
               LogFile = LogPath & CStr(Process.GetCurrentProcess().Id) & "_" & CStr(Threading.Thread.CurrentThread.ManagedThreadId) & "_" & isLS & ".txt"
            End If
            ' A line break is added only when missing, so callers may pass text with or without
            ' one.
            If Right(was, 2) <> vbCrLf Then
               was = was + vbCrLf
            End If
            System.IO.File.AppendAllText(LogFile, was)
         End If
      End If
      Err.Clear()
      Return retval
   End Function
#End Region
   ''' <summary>
   ''' Return a random number between 1 and val
   ''' </summary>
   Public Shared ReadOnly Property RandomNumberFromTo(toVal As Integer) As Integer
      Get
         On Error Resume Next
         Return PlainHelper.RandomNumberFromTo(toVal)
      End Get
   End Property

   ''' <summary>
   ''' Liefert die Anzahl der Prozessoren
   ''' </summary>
   Public Shared ReadOnly Property CoreCount As Integer
      Get
         On Error Resume Next
         Return PlainHelper.CoreCount
      End Get
   End Property
   ''' <summary>
   ''' Returns Minutes from midnight
   ''' </summary>
   Public Shared ReadOnly Property MinuteOfDay As Integer
      Get
         On Error Resume Next
         Return PlainHelper.MinuteOfDay
      End Get
   End Property

End Class
