Imports AccessUpload_dalsarex

Public Class FrmTestTests
    <Fact>
    Public Sub AddressListFillsTheGrid()
        Using w = WebStandIn.Start(), f As New FrmTest
            f.Show()
            UploadUtility.URL = w.BaseUrl & "005/"
            f.ButGetAddrList.PerformClick()
            ' The reply's three addresses become three grid rows. Column 0 holds the code and
            ' column 1 the full address. Column 2 holds a number, so it is compared with the
            ' integer 2, not with text.
            Assert.Equal(3, f.dgvAddr.Rows.Count)
            Assert.Equal("ADDR_CODE_1", f.dgvAddr.Rows(0).Cells(0).Value)
            Assert.Equal("示例省示例市示例区示例大道100号101房", f.dgvAddr.Rows(2).Cells(1).Value)
            Assert.Equal(2, f.dgvAddr.Rows(2).Cells(2).Value)
            ' Under this address the access code is unknown, so the reply lists no address.
            UploadUtility.URL = w.BaseUrl & "005/dzsqm/"
            f.ButGetAddrList.PerformClick()
            Assert.Equal(0, f.dgvAddr.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NoReplyLeavesTheGridAsItWas()
        Using f As New FrmTest
            f.Show()
            ' No server answers at this address, so the request fails. ResultValue stays Nothing
            ' and the grid keeps the row count it had when the form was shown.
            UploadUtility.URL = "http://127.0.0.1:1/005/"
            f.ButGetAddrList.PerformClick()
            Assert.Null(UploadUtility.ResultValue)
            Assert.Equal(1, f.dgvAddr.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PersonRegisterPostsAndShowsTheReply()
        Using w = WebStandIn.Start(), f As New FrmTest
            f.Show()
            UploadUtility.URL = w.BaseUrl & "005/"
            f.ButEmplReg.PerformClick()
            ' The ID number is checked inside a zjhm element of the XML the server received, so
            ' the request body itself is tested.
            Assert.Contains("<zjhm>11000020000101001X</zjhm>", w.Received())
            Assert.Contains("""state"":""1""", f.txtLog.Text)
            Assert.Contains("测试人员2", f.txtLog.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SampleRoundTripsThroughXml()
        Using f As New FrmTest
            f.Show()
            ' No URL is set for this button. Its result is checked only in the log, which must
            ' hold the sample in both its JSON form (AddrCode) and its XML form (dzbmsqm, xxdz).
            f.Button1.PerformClick()
            Assert.Contains("""AddrCode"":""ADDR_CODE_4""", f.txtLog.Text)
            Assert.Contains("<dzbmsqm>ADDR_CODE_4</dzbmsqm>", f.txtLog.Text)
            Assert.Contains("<xxdz>示例省示例市示例区示例大道100号102房</xxdz>", f.txtLog.Text)
        End Using
    End Sub
End Class
