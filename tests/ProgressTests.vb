' The progress control pelritoProgress.
Public Class ProgressTests

    <Fact>
    Public Sub SetValSizesThePanelOrTheEmptyImageAndClampsAtTheMaximum()
        NewDataFolder(Nothing)
        Using oBar As New pelritoProgress With {.Width = 200}
            Dim oPanel As Control = oBar.Controls("panelProgress")
            ' The zero maximum leaves 100 in force: 25 of 100 on a 200-wide bar gives 50, and 500
            ' clamps to the full 200.
            oBar.SetMax(100)
            oBar.SetMax(0)
            oBar.SetVal(25)
            Assert.Equal(50, oPanel.Width)
            oBar.SetVal(500)
            Assert.Equal(200, oPanel.Width)

            oBar.SetImages(pelritoUtils.GetMyMobileResourcesFile("Cloud.png"), pelritoUtils.GetMyMobileResourcesFile("CloudOrange.png"))
            Dim iFull As Integer = oBar.Controls("picFull").Height
            oBar.SetVal(25)
            ' With images, the empty image covers the unfilled share: 25 of 100 leaves 0.75 of the
            ' full height.
            Assert.Equal(CInt(iFull * 0.75), oBar.Controls("picEmpty").Height)
        End Using
    End Sub
End Class
