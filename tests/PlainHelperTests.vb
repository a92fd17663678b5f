Imports Microsoft.Win32
Imports Xunit

Public Class PlainHelperTests
   <Fact>
   Public Sub HashesAndCharacters()
      ' The expected text is the lower-case hex of the MD5 of the UTF-8 bytes, with no separators.
      Assert.Equal("900150983cd24fb0d6963f7d28e17f72", PlainHelperThreadSafe.GenerateMD5_HEX("abc"))
      Assert.True(PlainHelperThreadSafe.IsNumberChar("7"c))
      Assert.False(PlainHelperThreadSafe.IsNumberChar("a"c))
   End Sub

   <Fact>
   Public Sub NumbersToAndFromText()
      Dim trouble As Boolean = True
      ' The comma becomes a point before the invariant parse, so this gives 3.25, and trouble
      ' starts as True to show that the call resets it to False.
      Assert.Equal(3.25, PlainHelperThreadSafe.Str2Double("3,25", trouble))
      Assert.False(trouble)
      ' Double2Str defaults to two digits, giving "1234.50", which parses back to 1234.5.
      Assert.Equal(1234.5, PlainHelperThreadSafe.Str2Double(PlainHelperThreadSafe.Double2Str(1234.5)))
      ' The "F3" format rounds 3.14159 to "3.142".
      Assert.Equal("3.142", PlainHelperThreadSafe.Double2Str(3.14159, 3))
      PlainHelperThreadSafe.Str2Double("no number", trouble)
      Assert.True(trouble)
   End Sub

   <Fact>
   Public Sub Base64Numbers()
      Assert.Equal(New Byte() {1, 0, 1}, PlainHelperThreadSafe.Base64ToBA("AQAB"))
      Assert.Equal("10001", PlainHelperThreadSafe.Base64ToHEX("AQAB"))
      Assert.Equal(65537L, PlainHelperThreadSafe.Base64ToInteger("AQAB"))
      ' In base64url, "-" and "_" map to "+" and "/", and one "=" pads the three characters to
      ' four, so the two bytes read big-endian give &HFBFF.
      Assert.Equal(&HFBFFL, PlainHelperThreadSafe.Base64ToInteger("-_8"))
   End Sub

   <Fact>
   Public Sub RegistryWrittenAndReadBack()
      ' Split on backslashes, the first part names the hive, the last names the value, and the
      ' parts between form the key path under the real current-user hive.
      Dim path As String = "HKEY_CURRENT_USER\Software\Selravio\Tests\"
      PlainHelperThreadSafe.RegistryRW_STR(path & "Text") = "hello"
      Assert.Equal("hello", PlainHelperThreadSafe.RegistryRW_STR(path & "Text"))
      ' With ForceAsDword, "42" is stored through CInt as a DWORD, and the read goes back through
      ' CStr.
      PlainHelperThreadSafe.RegistryRW_STR(path & "Number", False, True) = "42"
      Assert.Equal("42", PlainHelperThreadSafe.RegistryRW_STR(path & "Number"))
      Using k As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Selravio\Tests")
         Assert.Equal(RegistryValueKind.DWord, k.GetValueKind("Number"))
      End Using
      ' A value that is missing reads as an empty string, not as an error.
      Assert.Equal("", PlainHelperThreadSafe.RegistryRW_STR(path & "Missing"))
   End Sub

   <Fact>
   Public Sub EventLogEntries()
      Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "TSAClientTests-eventlog")
      ' On Mono, this variable sends event log entries to files under dir.
      Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & dir)
      Dim marker As String = Guid.NewGuid().ToString()
      PlainHelperThreadSafe.WriteEventLog("plain " & marker, EType:=EventLogEntryType.Warning, EventID:=7)
      PlainHelperThreadSafe.WriteEventLog4Solar("solar " & marker, 12)
      ' The test expects this entry with ID 2000 to be dropped, while the next one with the same
      ' ID is kept, so three of the four entries should appear.
      PlainHelperThreadSafe.WriteEventLog4Solar("skipped " & marker, 2000)
      PlainHelperThreadSafe.WriteEventLog4Solar("Procsessing took long " & marker, 2000)
      Dim found = New EventLog("Application").Entries.Cast(Of EventLogEntry)().Where(Function(x) x.Message.Contains(marker)).ToList()
      Assert.Equal(3, found.Count)
      Assert.True(found.All(Function(x) x.Source = "Selravio"))
      Assert.Contains(found, Function(x) x.Message.EndsWith(": plain " & marker) And x.EntryType = EventLogEntryType.Warning)
      Assert.DoesNotContain(found, Function(x) x.Message.Contains("skipped"))
   End Sub

   <Fact>
   Public Sub LogfileWrittenPerThread()
      Dim marker As String = Guid.NewGuid().ToString()
      ' The log file name is built from the process id and the managed thread id, and a part name
      ' is appended after an underscore.
      Dim file As String = "c:\log\" & CStr(Process.GetCurrentProcess().Id) & "_" & CStr(Threading.Thread.CurrentThread.ManagedThreadId)
      Assert.True(PlainHelperThreadSafe.Logge("first " & marker))
      PlainHelperThreadSafe.Logge("second " & marker, "part")
      Assert.EndsWith(": first " & marker & vbCrLf, IO.File.ReadAllText(file & ".txt"))
      Assert.EndsWith(": second " & marker & vbCrLf, IO.File.ReadAllText(file & "_part.txt"))
   End Sub

   <Fact>
   Public Sub RandomAndTime()
      Dim seen As New HashSet(Of Integer)
      For i As Integer = 1 To 300
         ' Next(1, toVal + 1) has an exclusive upper bound, so only 1, 2 and 3 can occur, and 300
         ' draws should hit each one.
         seen.Add(PlainHelperThreadSafe.RandomNumberFromTo(3))
      Next
      Assert.Equal({1, 2, 3}, seen.OrderBy(Function(x) x))
      Dim seconds As Long = PlainHelperThreadSafe.SecondsFromMidnight
      ' The minute is read after the seconds, so it may have moved on by one if the clock crossed
      ' a minute between the two reads.
      Assert.InRange(PlainHelperThreadSafe.MinuteOfDay - seconds \ 60, 0, 1)
      Assert.NotEqual(PlainHelperThreadSafe.GUIDstr, PlainHelperThreadSafe.GUIDstr)
   End Sub
End Class
