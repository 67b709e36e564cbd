Imports Xunit

''' <summary>
''' Checks that the embedded firmware image and its version resource match, the image holding 81920
''' bytes.
''' </summary>
Public Class ResourcesTests
    <Fact>
    Public Sub TheFirmwareImageAndItsVersionAreEmbedded()
        Assert.Equal("511026", Global.ACCUpdate.My.Resources.Version)
        Assert.Equal(81920, Global.ACCUpdate.My.Resources._511026.Length)
    End Sub
End Class
