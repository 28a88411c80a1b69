Imports AccessUpload_LANRENEX

Public Class FrmUploadTestTests
    <Fact>
    Public Sub SignedRequestIsAccepted()
        ' Each test opens its own WebStandIn and form. UploadUtility.URL is shared, so every test
        ' sets it again to point under the server's 004/ path.
        Using w = WebStandIn.Start(), f As New FrmUploadTest
            f.Show()
            UploadUtility.URL = w.BaseUrl & "004/"
            f.ButCheckWebMD5.PerformClick()
            Assert.Contains("""result"":""true""", f.TxtLog.Text)
            Assert.Contains("worker_count", f.TxtLog.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChangedBodyIsRefused()
        Using w = WebStandIn.Start(), f As New FrmUploadTest
            f.Show()
            UploadUtility.URL = w.BaseUrl & "004/"
            Dim par As New SortedDictionary(Of String, String)
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' SetWebPar and CreateSignature are private, so they are reached through reflection.
            ' The signature is made over a body of type 1, then the body is changed to type 2, so
            ' the posted parameters no longer match their signature.
            GetType(FrmUploadTest).GetMethod("SetWebPar", flags).Invoke(f, {par})
            par("body") = "{""type"":""1""}"
            GetType(FrmUploadTest).GetMethod("CreateSignature", flags).Invoke(f, {par})
            par("body") = "{""type"":""2""}"
            Dim s = UploadUtility.POSTData("UploadSmz/GetBaseDataDictionary", par, 15000)
            ' The reply must carry a false result together with the signature error text, not
            ' merely fail.
            Assert.Contains("""result"":""false""", s)
            Assert.Contains("签名错误", s)
        End Using
    End Sub

    <Fact>
    Public Sub WorkerUploadIsReceived()
        Using w = WebStandIn.Start(), f As New FrmUploadTest
            f.Show()
            UploadUtility.URL = w.BaseUrl & "004/"
            f.ButUploadPeople.PerformClick()
            Assert.Contains("""result"":""true""", f.TxtLog.Text)
            Assert.Contains("""guid"":""dadaf990-791f-450c-adda-cdf7920c4c93""", f.TxtLog.Text)
            ' The ID number is looked for in the raw request the server received, so this proves
            ' the upload left the form and not just that it was logged.
            Assert.Contains("110000200001010011", w.Received())
        End Using
    End Sub
End Class
