Imports Microsoft.Win32

''' <summary>
''' Plain helpers for hashing, numbers, registry, event log and time. PlainHelperThreadSafe wraps
''' them in error handlers; here exceptions reach the caller.
''' </summary>
Public Class PlainHelper
   Private Shared ReadOnly RandomGen As New Random()

   ''' <summary>
   ''' Create a MD5 string: lower-case hex of the UTF-8 bytes' hash
   ''' </summary>
   Public Shared Function GenerateMD5_HEX(strSource As String) As String
      Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
         Return BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(strSource))).Replace("-", "").ToLowerInvariant()
      End Using
   End Function

   ''' <summary>
   ''' Char is 0..9  Then return true
   ''' </summary>
   Public Shared ReadOnly Property IsNumberChar(ToCheck As Char) As Boolean
      Get
         Return ToCheck >= "0"c And ToCheck <= "9"c
      End Get
   End Property

   ''' <summary>
   ''' True when the process runs as administrator (root)
   ''' </summary>
   Public Shared ReadOnly Property IsElevated As Boolean
      Get
         Return New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
      End Get
   End Property

   ''' <summary>
   ''' Write s Value as/to Event Viewer, under the source AModule in the Application log
   ''' </summary>
   Public Shared Sub WriteEventLog(ByVal Value As String, ByVal AModule As String, ByVal EType As EventLogEntryType, ByVal EventID As Integer)
      If Not EventLog.SourceExists(AModule) Then EventLog.CreateEventSource(AModule, "Application")
      EventLog.WriteEntry(AModule, Value, EType, EventID)
   End Sub

   ''' <summary>
   ''' String to double. Comma or point as decimal separator; Trouble is True when the text is no number.
   ''' </summary>
   Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
      Dim retVal As Double = 0
      Trouble = Not Double.TryParse(Replace(Trim(InputString), ",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, retVal)
      Return retVal
   End Function

   ''' <summary>
   ''' Double to string with a point and AfterCommaDigits digits after it
   ''' </summary>
   Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
      Return InputVal.ToString("F" & CStr(AfterCommaDigits), Globalization.CultureInfo.InvariantCulture)
   End Function

   ''' <summary>
   ''' Ein GUID liefern
   ''' </summary>
   Public Shared ReadOnly Property GUIDstr As String
      Get
         Return Guid.NewGuid().ToString()
      End Get
   End Property

   ''' <summary>
   ''' Opens the base key of a hive given as HKEY_LOCAL_MACHINE, HKLM, HKEY_CURRENT_USER, HKCU,
   ''' HKEY_CLASSES_ROOT, HKCR or HKEY_USERS.
   ''' </summary>
   Private Shared Function BaseKey(ByVal HiveName As String, ByVal Force32Bit As Boolean) As RegistryKey
      Dim h As RegistryHive
      Select Case UCase(HiveName)
         Case "HKEY_LOCAL_MACHINE", "HKLM" : h = RegistryHive.LocalMachine
         Case "HKEY_CURRENT_USER", "HKCU" : h = RegistryHive.CurrentUser
         Case "HKEY_CLASSES_ROOT", "HKCR" : h = RegistryHive.ClassesRoot
         Case "HKEY_USERS", "HKU" : h = RegistryHive.Users
         Case Else : Throw New ArgumentException("Unknown registry hive " & HiveName)
      End Select
      Return RegistryKey.OpenBaseKey(h, If(Force32Bit, RegistryView.Registry32, RegistryView.Default))
   End Function

   ''' <summary>
   ''' Registry Lesen bzw. Schreiben. Hive is the full path: hive\key\value name. A missing value
   ''' reads as "". ForceAsDword writes the value as a DWORD.
   ''' </summary>
   Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
      Get
         Dim parts() As String = Split(Hive, "\")
         Using k As RegistryKey = BaseKey(parts(0), Force32Bit).OpenSubKey(Join(parts.Skip(1).Take(parts.Length - 2).ToArray(), "\"))
            If k Is Nothing Then Return ""
            Return CStr(k.GetValue(parts(parts.Length - 1), ""))
         End Using
      End Get
      Set(ByVal value As String)
         Dim parts() As String = Split(Hive, "\")
         Using k As RegistryKey = BaseKey(parts(0), Force32Bit).CreateSubKey(Join(parts.Skip(1).Take(parts.Length - 2).ToArray(), "\"))
            If ForceAsDword Then
               k.SetValue(parts(parts.Length - 1), CInt(value), RegistryValueKind.DWord)
            Else
               k.SetValue(parts(parts.Length - 1), value, RegistryValueKind.String)
            End If
         End Using
      End Set
   End Property

   ''' <summary>
   ''' Reads the value from HKEY_LOCAL_MACHINE, else from HKEY_CURRENT_USER. Writing stores it under
   ''' both; a hive that can't be written (no rights) is skipped.
   ''' </summary>
   Public Shared Property RegistryValueHKLM_and_HKCU(ByVal KeyPath As String, ByVal ValueName As String, Optional ByVal Force32Bit As Boolean = False) As String
      Get
         Dim retVal As String = RegistryRW_STR("HKEY_LOCAL_MACHINE\" & KeyPath & "\" & ValueName, Force32Bit)
         If retVal = "" Then retVal = RegistryRW_STR("HKEY_CURRENT_USER\" & KeyPath & "\" & ValueName, Force32Bit)
         Return retVal
      End Get
      Set(ByVal value As String)
         Try
            RegistryRW_STR("HKEY_LOCAL_MACHINE\" & KeyPath & "\" & ValueName, Force32Bit) = value
         Catch ex As Exception When TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Security.SecurityException
         End Try
         RegistryRW_STR("HKEY_CURRENT_USER\" & KeyPath & "\" & ValueName, Force32Bit) = value
      End Set
   End Property

   ''' <summary>
   ''' Returns Seconds from midnight
   ''' </summary>
   Public Shared ReadOnly Property SecondsFromMidnight As Long
      Get
         Return CLng(Int(Now.TimeOfDay.TotalSeconds))
      End Get
   End Property

   ''' <summary>
   ''' Returns Minutes from midnight
   ''' </summary>
   Public Shared ReadOnly Property MinuteOfDay As Integer
      Get
         Return CInt(Int(Now.TimeOfDay.TotalMinutes))
      End Get
   End Property

   ''' <summary>
   ''' Return a random number between 1 and val
   ''' </summary>
   Public Shared ReadOnly Property RandomNumberFromTo(toVal As Integer) As Integer
      Get
         SyncLock RandomGen
            Return RandomGen.Next(1, toVal + 1)
         End SyncLock
      End Get
   End Property

   ''' <summary>
   ''' Liefert die Anzahl der Prozessoren
   ''' </summary>
   Public Shared ReadOnly Property CoreCount As Integer
      Get
         Return Environment.ProcessorCount
      End Get
   End Property
End Class
