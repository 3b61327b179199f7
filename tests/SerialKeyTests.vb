Imports System.IO
Imports Xunit

''' <summary>
''' About's Remove watermark, through WatermarkLicense. No valid key is made here.
''' </summary>
Public Class SerialKeyTests

    <Fact>
    Public Sub AKeyThatIsNotValidIsNotSavedAndTheWatermarkStays()
        ' This is where a saved key is expected. The test assumes no key file exists there before
        ' it runs.
        Dim keyFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                   "lordeTro", "KaraokeMaker", "watermark.key")

        ' The key is not valid, so Save must throw. Afterwards there is no key file, the watermark
        ' stays on, and CurrentKey is empty.
        Assert.Throws(Of InvalidOperationException)(Sub() WatermarkLicense.Save("ABCD-EFGH-JKMN-PQRS-TUVW-XYZ2"))

        Assert.False(File.Exists(keyFile))
        Assert.False(WatermarkLicense.IsRemoved())
        Assert.Equal("", WatermarkLicense.CurrentKey())
    End Sub

End Class
