' Stand-in for the maker's time-stamp signing component (ProgId "Selravio.Pfx"), which is not to
' be had. It signs RFC 3161 time-stamp responses with BouncyCastle, using the key and certificate
' of a PFX file: appSettings "PfxFile" and "PfxPassword", by default test.pfx (password "test")
' beside this assembly. test.pfx and test.crt are a test key and its certificate, no real ones.
Imports System.Configuration
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.Utilities.Collections

<Runtime.InteropServices.ProgId("Selravio.Pfx")>
Public Class Pfx
   ''' <summary>
   ''' 0 = Unknown, 1 = RSA, 2 = DSA, 3 = ECDSA 4 = None or unknown
   ''' </summary>
   Public TimeStampType As Integer = 0
   Public LastErrorString As String = ""

   ''' <summary>
   ''' Return the DER TimeStampResp for a DER TimeStampReq. A request that can't be read, or a PFX
   ''' without a key, gives an empty array and LastErrorString says why.
   ''' </summary>
   Public Function TSR(ByVal Postedbinary() As Byte, ByVal RemoteAddress As String, ByVal RemoteHost As String, ByVal UserAgent As String) As Byte()
      Try
         Dim request As New TimeStampRequest(Postedbinary)
         Dim file As String = If(ConfigurationManager.AppSettings("PfxFile"), IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Pfx).Assembly.CodeBase).LocalPath), "test.pfx"))
         Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
         Using s As IO.Stream = IO.File.OpenRead(file)
            store.Load(s, If(ConfigurationManager.AppSettings("PfxPassword"), "test").ToCharArray())
         End Using
         Dim keyAlias As String = store.Aliases.FirstOrDefault(Function(a) store.IsKeyEntry(a))
         If keyAlias Is Nothing Then
            TimeStampType = 4
            LastErrorString = "No private key in " & file
            Return New Byte() {}
         End If
         Dim key As Org.BouncyCastle.Crypto.AsymmetricKeyParameter = store.GetKey(keyAlias).Key
         TimeStampType = If(TypeOf key Is RsaKeyParameters, 1, If(TypeOf key Is DsaKeyParameters, 2, If(TypeOf key Is ECKeyParameters, 3, 4)))
         Dim cert As Org.BouncyCastle.X509.X509Certificate = store.GetCertificate(keyAlias).Certificate
         Dim tokenGen As New TimeStampTokenGenerator(key, cert, TspAlgorithms.Sha256, "1.2.3.4.1")
         tokenGen.SetCertificates(CollectionUtilities.CreateStore({cert}))
         Dim genTime As DateTime = DateTime.UtcNow
         Return New TimeStampResponseGenerator(tokenGen, TspAlgorithms.Allowed).Generate(request, Org.BouncyCastle.Math.BigInteger.ValueOf(genTime.Ticks), genTime).GetEncoded()
      Catch ex As Exception
         LastErrorString = "Time-stamp failed: " & ex.Message
         Return New Byte() {}
      End Try
   End Function
End Class
