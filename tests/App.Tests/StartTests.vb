''' <summary>
''' Checks that opening the main form with a card holding three transactions loads them, shows tag,
''' take and order counts in the status label, and loads field definitions and reader settings.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainFormLoadsTheCardFolder()
        NewCard("bsTransa.txt")
        Using f As New frmMain
            Assert.Equal(3, Main.gv.bsTransa.Rows.Count)
            Assert.Contains("#Assets:3   Tags:2   Takes:1", f.lbNumScanned.Text)
            Assert.Contains("Completed Orders:0/3", f.lbNumScanned.Text)
            Assert.True(Main.gv.NumTagFields > 0 AndAlso Main.gv.NumTakeFields > 0)
            Assert.True(Main.gv.dsMain.Tables.Contains("readerfields"))
            Assert.Equal("127.0.0.1", Main.gv.bsReaderSettings.Rows(0)("tcpaddr").ToString)
        End Using
    End Sub
End Class
