Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

''' <summary>
''' Covers two behaviours of the alarm settings types: Clone must copy every property into a new
''' object, and a BinaryFormatter round trip must keep the saved values while the non-serialized
''' fields come back Nothing.
''' </summary>
Public Class AlarmConfigTests
    <Fact>
    Public Sub ClonesCarryEveryProperty()
        Dim way As New AlarmWayItem With {.Enabled = True, .Type = AlarmWay.喵提醒, .Data = "code1"}
        ' Clone returns Object, so the result is cast back; NotSame then shows that a new instance
        ' was made and not the same reference returned.
        Dim wayClone = CType(way.Clone(), AlarmWayItem)
        Assert.NotSame(way, wayClone)
        ' Turning the Boolean, the enum and the string into one String array lets a single
        ' Assert.Equal check all three; an enum's ToString gives the member name, such as 喵提醒.
        Assert.Equal({"True", "喵提醒", "code1"}, {wayClone.Enabled.ToString, wayClone.Type.ToString, wayClone.Data})

        Dim type As New AlarmTypeItem With {.Type = AlarmType.监控区域出现关键词, .Data = "库存", .OnlyChangedCallJS = True}
        Dim typeClone = CType(type.Clone(), AlarmTypeItem)
        Assert.NotSame(type, typeClone)
        Assert.Equal({"监控区域出现关键词", "库存", "True"}, {typeClone.Type.ToString, typeClone.Data, typeClone.OnlyChangedCallJS.ToString})
    End Sub

    <Fact>
    Public Sub SavedSettingsKeepTheirValuesButNotTheNonSerializedFields()
        ' Title, FilePath and TabPageKey get values here, so the Null checks at the end show that
        ' serialization dropped them, not that they were never set.
        Dim config As New AlarmConfig With {.Title = "价格", .FilePath = "/tmp/a.cfg", .TabPageKey = "tab1", .CheckInterval = 60, .XPath = "//div[@id='price']"}
        config.AlarmWayItems.Add(New AlarmWayItem With {.Enabled = True, .Type = AlarmWay.微信, .Data = "webhook-key"})
        ' Enabled is left at its default, so the round trip must read back "False" for this item.
        config.AlarmWayItems.Add(New AlarmWayItem With {.Type = AlarmWay.喵提醒, .Data = "code1"})
        config.AlarmTypeItem = New AlarmTypeItem With {.Type = AlarmType.监控区域未出现关键词, .Data = "有货"}

        Dim read As AlarmConfig
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, config)
            ' The stream is rewound to 0 after writing; otherwise Deserialize would start reading
            ' at the end of the data.
            ms.Position = 0
            read = CType(bf.Deserialize(ms), AlarmConfig)
        End Using

        Assert.Equal({config.ID, "60", config.XPath}, {read.ID, read.CheckInterval.ToString, read.XPath})
        Assert.Equal({"True 微信 webhook-key", "False 喵提醒 code1"},
                     read.AlarmWayItems.Select(Function(w) $"{w.Enabled} {w.Type} {w.Data}"))
        Assert.Equal({"监控区域未出现关键词", "有货"}, {read.AlarmTypeItem.Type.ToString, read.AlarmTypeItem.Data})
        Assert.Null(read.Title)
        Assert.Null(read.FilePath)
        Assert.Null(read.TabPageKey)
    End Sub
End Class
