Imports Utilities.OptionKeys
Imports Xunit

Public Class KeysTests

    <Fact>
    Public Sub KeysNameTheResourceOptionAndItsSubPaths()
        ' The same key is reachable through AKeys(Of ResourceKeys).Instance and through
        ' ResourceKeys.Instance. The sub-paths each begin with a backslash.
        Assert.Equal("resource_path", AKeys(Of ResourceKeys).Instance.DocuProResourcePath)
        Dim keys = ResourceKeys.Instance
        Assert.Equal({"\eRecording", "\Images", "\Labels", "\Receipts"},
                     {keys.eRecordingSubPath, keys.ImageSubPath, keys.LabelsSubPath, keys.ReceiptsSubPath})
        Assert.Equal("[grantor]", FeeInputCodeKeys.Instance.Grantor)
        Assert.Equal("[grantee]", FeeInputCodeKeys.Instance.Grantee)
    End Sub

    <Fact>
    Public Sub InstanceIsSharedUntilSetToNothing()
        ' Instance hands out one shared object. Setting it to Nothing makes the next read build a
        ' new one, which stays in place for later tests.
        Dim first = AKeys(Of FeeInputCodeKeys).Instance
        Assert.Same(first, FeeInputCodeKeys.Instance)
        FeeInputCodeKeys.Instance = Nothing
        Assert.NotSame(first, FeeInputCodeKeys.Instance)
    End Sub

End Class
