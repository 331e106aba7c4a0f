Imports System.Drawing
Imports System.IO
Imports ObteNix
Imports Xunit

Public Class KNCustomizedDisplaySettingTests

    ''' <summary>
    ''' Round-trips a setting through XML text in memory into a fresh instance; the writer is closed
    ''' before reading so that its output is flushed.
    ''' </summary>
    Private Shared Function SaveAndLoad(ByVal setting As KNCustomizedDisplaySetting) As KNCustomizedDisplaySetting
        Dim text As New StringWriter()
        Dim writer As New Xml.XmlTextWriter(text)
        setting.Save(writer)
        writer.Close()
        Dim loaded As New KNCustomizedDisplaySetting()
        Dim reader As New Xml.XmlTextReader(New StringReader(text.ToString()))
        loaded.Load(reader)
        reader.Close()
        Return loaded
    End Function

    ' A customized display is saved with its parameter filters, none or some, and reads back as saved.
    <Fact>
    Public Sub ACustomizedDisplayReadsBackWithOrWithoutParameterFilters()
        ' First round without filters: the mode and size come back, and the filter list is empty
        ' rather than Nothing.
        Dim setting As New KNCustomizedDisplaySetting With {.Name = "Pumps", .ShowParameters = KNCustomizedDisplaySetting.EnumParametersDisplay.Customized, .DefaultSize = New SizeF(120, 90)}
        Dim loaded As KNCustomizedDisplaySetting = SaveAndLoad(setting)
        Assert.Equal(KNCustomizedDisplaySetting.EnumParametersDisplay.Customized, loaded.ShowParameters)
        Assert.Equal(New SizeF(120, 90), loaded.DefaultSize)
        Assert.Empty(loaded.NodeTypeParameterFilters)

        Dim filter As New KNCustomizedDisplaySetting.NodeTypeParameterFilter With {.NodeType = "Requirement"}
        filter.ParameterSettings.Add(New KNCustomizedDisplaySetting.ParameterVisibleSetting With {.Name = "Flow", .Visible = True})
        setting.NodeTypeParameterFilters.Add(filter)
        ' Second round on the same setting, now with one Requirement filter that shows Flow;
        ' Pressure, which has no entry, reads back as not visible.
        loaded = SaveAndLoad(setting)
        Assert.True(loaded.IsParameterVisibleSetting("Requirement", "Flow"))
        Assert.False(loaded.IsParameterVisibleSetting("Requirement", "Pressure"))
    End Sub

End Class
