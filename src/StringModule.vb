''' <summary>
''' Base64 numbers as in JSON web keys: big-endian bytes, base64 or base64url, padding optional.
''' </summary>
Public Module StringModule
   ''' <summary>
   ''' From "AQI" to byteArray
   ''' </summary>
   Public Function Base64ToBA(ByVal Base64Number As String) As Byte()
      Dim s As String = Replace(Replace(Trim(Base64Number), "-", "+"), "_", "/")
      If s.Length Mod 4 <> 0 Then s = s & New String("="c, 4 - s.Length Mod 4)
      Return Convert.FromBase64String(s)
   End Function

   ''' <summary>
   ''' From "AQI" to "1A0": the number in hex, without leading zeros. Both strings!!
   ''' </summary>
   Public Function Base64ToHEX(ByVal Base64Number As String) As String
      Dim h As String = BitConverter.ToString(Base64ToBA(Base64Number)).Replace("-", "").TrimStart("0"c)
      If h = "" Then h = "0"
      Return h
   End Function

   ''' <summary>
   ''' From "AQI" to 1A0
   ''' </summary>
   Public Function Base64ToInteger(ByVal Base64Number As String) As Long
      Dim retVal As Long = 0
      For Each b As Byte In Base64ToBA(Base64Number)
         retVal = retVal * 256 + b
      Next
      Return retVal
   End Function
End Module
