Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.X509
Imports Xunit

Public Class DefaultPageTests
   <Fact>
   Public Sub TimeStampRequestGetsSignedResponse()
      Dim hash() As Byte = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("hello"))
      Dim gen As New TimeStampRequestGenerator()
      gen.SetCertReq(True)
      Dim request As TimeStampRequest = gen.Generate(TspAlgorithms.Sha256, hash, BigInteger.ValueOf(4711))
      Dim page As New _Default()
      Dim response As New TimeStampResponse(page(request.GetEncoded(), "127.0.0.1", "localhost"))
      response.Validate(request)
      Assert.Equal(0, response.Status)
      Assert.Equal(1, page.TimeStampType)
      Assert.Equal("", page.LastSelravioError)
      Dim info As TimeStampTokenInfo = response.TimeStampToken.TimeStampInfo
      Assert.Equal(hash, info.GetMessageImprintDigest())
      Assert.Equal(BigInteger.ValueOf(4711), info.Nonce)
      ' test.crt is read from the working directory, so it has to sit beside the test output; the
      ' token's signature is checked against it.
      Dim cert As X509Certificate = New X509CertificateParser().ReadCertificate(IO.File.ReadAllBytes("test.crt"))
      response.TimeStampToken.Validate(cert)
      Assert.Single(response.TimeStampToken.GetCertificates().EnumerateMatches(Nothing))
   End Sub

   <Fact>
   Public Sub EmptyOrBadPostGivesError()
      Dim page As New _Default()
      ' An empty post has to give an empty array and exactly this message, while a non-empty post
      ' that is no DER request gives some other non-empty message.
      Assert.Empty(page(New Byte() {}, "127.0.0.1"))
      Assert.Equal("Posted binary empty", page.LastSelravioError)
      Assert.Empty(page(Text.Encoding.ASCII.GetBytes("no request"), "127.0.0.1"))
      Assert.NotEqual("", page.LastSelravioError)
      Assert.NotEqual("Posted binary empty", page.LastSelravioError)
   End Sub

   <Fact>
   Public Sub RootURLStoresFolder()
      Dim page As New _Default()
      page.RootURL = "http://card.example/tsa/Default.aspx"
      Assert.Equal("http://card.example/tsa/", page.RootURL)
      ' The stored value keeps only the folder of the first URL, and this second value, which has
      ' no scheme, leaves it unchanged.
      page.RootURL = "card.example/other/"
      Assert.Equal("http://card.example/tsa/", page.RootURL)
   End Sub
End Class
