Public Class BuildTests

    <Fact>
    Public Sub TheDataFolderHoldsTheShippedTemplates()
        Assert.True(File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Resources\KMLdefinition.KML"))
        Assert.True(File.Exists(pelritoUtils.GetMyDaldarixFolder() & "\Resources\Station.html"))
    End Sub

End Class
