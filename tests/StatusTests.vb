Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.Util.Devices

''' <summary>
''' Builds devices in memory and checks what GetCapiStatus, HasDiscreteStates, StatusShapeKey and
''' GetStatusForValue derive from their value, string, flags, version and value/status and
''' value/graphic pairs. Switch and Lamp are the shared builders: Switch puts one fixed status pair
''' per label at 0, 100, 200 and so on, and Lamp adds Off/On control uses, a 1 to 99 Dim range and a
''' graphic for On. Version 3 and version 4 devices are both checked, since some results differ
''' between them, such as the invalid-value status.
''' </summary>
Public Class StatusTests
    ''' <summary>A lamp: Off at 0, Dim 1 to 99, On at 100 with its graphic.</summary>
    Private Shared Function Lamp(value As Double, Optional version As Double = 3) As DeviceClass
        ' Off and On land at 0 and 100, so pairs 0 and 1 are the fixed states the control uses are
        ' set on.
        Dim dv As DeviceClass = Switch(value, version, "Off", "On")
        dv.VSPairs(0).ControlUse = ePairControlUse._Off
        dv.VSPairs(1).ControlUse = ePairControlUse._On
        ' The third pair covers 1 to 99 and shows as prefix, value, suffix: 50 gives "Dim 50%".
        dv.VSPairs.Add(New VSVGPairs.VSPair With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 99,
                       .RangeStatusPrefix = "Dim ", .RangeStatusSuffix = "%", .ControlUse = ePairControlUse._Dim})
        ' Only the value 100 has a graphic, so Lamp(50) reports an empty image file.
        dv.VGPairs.Add(New VSVGPairs.VGPair With {.Set_Value = 100, .Graphic = "/images/on.png"})
        Return dv
    End Function

    ''' <summary>A device with one fixed state a label, at the values 0, 100, 200 and so on.</summary>
    Private Shared Function Switch(value As Double, version As Double, ParamArray labels() As String) As DeviceClass
        Dim dv As New DeviceClass With {.Name = "Switch", .Version = version, .HSdevValue = value}
        For i As Integer = 0 To labels.Length - 1
            ' Label i gets value i * 100, so three labels sit at 0, 100 and 200.
            dv.VSPairs.Add(New VSVGPairs.VSPair With {.Value = i * 100, .Status = labels(i)})
        Next
        Return dv
    End Function

    <Fact>
    Sub ALegacyDeviceTakesItsStatusFromItsPairs()
        Dim status As CAPI.CAPIStatus = GetCapiStatus(Lamp(100))
        ' At 100 the fixed On pair gives status and HTML, its _On use gives tablecellon, and the
        ' graphic pair gives the image.
        Assert.Equal({"On", "On", "tablecellon", "/images/on.png"}, {status.Status, status.StatusHTML, status.ClassName, status.ImageFile})

        status = GetCapiStatus(Lamp(50))
        ' 50 falls in the 1 to 99 range pair, whose _Dim use gives tablecelldim.
        Assert.Equal({"Dim 50%", "tablecelldim", ""}, {status.Status, status.ClassName, status.ImageFile})
        Assert.Equal("tablecelloff", GetCapiStatus(Lamp(0)).ClassName)
    End Sub

    <Fact>
    Sub WithoutPairsTheValueGivesTheStatus()
        ' With no pairs the value alone picks the status: 0 gives Off, 100 and 255 give On, 50
        ' gives Dim 50% and 98.5 gives Unknown; StatusHTML writes the percent sign as &#37;.
        Dim status As CAPI.CAPIStatus = GetCapiStatus(New DeviceClass With {.HSdevValue = 50})
        Assert.Equal({"Dim 50%", "Dim 50&#37;", "tablecelldefault"}, {status.Status, status.StatusHTML, status.ClassName})
        Assert.Equal("Off", GetCapiStatus(New DeviceClass).Status)
        Assert.Equal("On", GetCapiStatus(New DeviceClass With {.HSdevValue = 100}).Status)
        Assert.Equal("On", GetCapiStatus(New DeviceClass With {.HSdevValue = 255}).Status)
        Assert.Equal("Unknown", GetCapiStatus(New DeviceClass With {.HSdevValue = 98.5}).Status)
    End Sub

    <Fact>
    Sub InvalidValuesAndTheNoStatusFlags()
        ' InvalidValue gives the unknown class and image; version 4 words the status
        ' Unknown/Invalid instead.
        Dim status As CAPI.CAPIStatus = GetCapiStatus(New DeviceClass With {.InvalidValue = True})
        Assert.Equal({"Unknown", "tablecellunknown", "/images/HomeSeer/status/unknown.png"}, {status.Status, status.ClassName, status.ImageFile})
        Assert.Equal("Unknown/Invalid", GetCapiStatus(New DeviceClass With {.InvalidValue = True, .Version = 4}).Status)

        Dim dv As DeviceClass = Lamp(100)
        ' NO_STATUS blanks only the status text and NO_STATUS_GRAPHIC only the image; each
        ' assignment replaces the other flag.
        dv.MISC = Enums.dvMISC.NO_STATUS
        status = GetCapiStatus(dv)
        Assert.Equal({"", "/images/on.png"}, {status.Status, status.ImageFile})
        dv.MISC = Enums.dvMISC.NO_STATUS_GRAPHIC
        status = GetCapiStatus(dv)
        Assert.Equal({"On", ""}, {status.Status, status.ImageFile})
    End Sub

    <Fact>
    Sub TheImageComesFromAnImgTagOrAFileNamedAfterTheStatus()
        ' An img tag in the device string supplies the image source and sets the class to custom.
        Dim status As CAPI.CAPIStatus = GetCapiStatus(New DeviceClass With {.HSdevString = "<img src='/images/x.png'>"})
        Assert.Equal({"/images/x.png", "tablecellcustom"}, {status.ImageFile, status.ClassName})

        Dim html As String = FixPath(gExePath & "\html")
        Directory.CreateDirectory(FixPath(html & "\images\HomeSeer\status"))
        ' "Door Open" lower-cased without spaces is found as dooropen.png in the html root and
        ' returned as a bare file name, while "Window Open" is found as a gif in the status folder
        ' and returned with its web path.
        File.WriteAllText(FixPath(html & "\dooropen.png"), "")
        File.WriteAllText(FixPath(html & "\images\HomeSeer\status\windowopen.gif"), "")
        Try
            Assert.Equal("dooropen.png", GetCapiStatus(New DeviceClass With {.HSdevString = "Door Open"}).ImageFile)
            Assert.Equal("/images/HomeSeer/status/windowopen.gif", GetCapiStatus(New DeviceClass With {.HSdevString = "Window Open"}).ImageFile)
        Finally
            Directory.Delete(html, True)
        End Try
    End Sub

    <Fact>
    Sub AVersion4DeviceTakesItsStatusFromItsFeature()
        Dim status As CAPI.CAPIStatus = GetCapiStatus(Lamp(100, 4))
        ' The version 4 status also carries the numeric value, here 100.
        Assert.Equal({"On", "/images/on.png", "100"}, {status.Status, status.ImageFile, status.Value.ToString()})
        ' An upper-case IMG tag is matched like a lower-case one.
        Assert.Equal("/images/HomeSeer/status/on.gif", GetCapiStatus(New DeviceClass With {.Version = 4, .HSdevString = "<IMG src='/images/HomeSeer/status/on.gif'>"}).ImageFile)

        Dim thermometer As New DeviceClass With {.Version = 4, .HSdevValue = 2254}
        thermometer.VSPairs.Add(New VSVGPairs.VSPair With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 0, .RangeEnd = 10000,
                                .ValueOffset = 100, .RangeStatusDivisor = 100, .RangeStatusDecimals = 1, .RangeStatusPrefix = "Hall ", .RangeStatusSuffix = " C"})
        ' 2254 minus offset 100 is 2154, divided by 100 is 21.54, shown with one decimal as 21.5
        ' between prefix and suffix.
        Assert.Equal("Hall 21.5 C", GetCapiStatus(thermometer).Status)
    End Sub

    <Fact>
    Sub DiscreteStatesAreTwoToTwelveFixedStates()
        ' One fixed state is not discrete and two are, in either version; Lamp's range pair rules
        ' a device out, and the second argument 2 acts as a maximum, so three states fail.
        Assert.False(HasDiscreteStates(Switch(0, 3, "Off")))
        Assert.True(HasDiscreteStates(Switch(0, 3, "Off", "On")))
        Assert.True(HasDiscreteStates(Switch(0, 4, "Off", "On")))
        Assert.False(HasDiscreteStates(Lamp(0, 4)))
        Assert.False(HasDiscreteStates(Switch(0, 3, "Off", "On", "Open"), 2))
    End Sub

    <Fact>
    Sub TheShapeKeyChangesWithTheStatesOnly()
        Dim key As String = StatusShapeKey(Switch(0, 3, "Off", "On"))
        Assert.Matches("^[0-9a-f]{8}$", key)
        ' A changed value leaves the key alone, while a changed label or range suffix changes it;
        ' a device without pairs gets an empty key.
        Assert.Equal(key, StatusShapeKey(Switch(100, 3, "Off", "On")))
        Assert.NotEqual(key, StatusShapeKey(Switch(0, 3, "Off", "Open")))
        Dim lamp4 As DeviceClass = Lamp(0, 4)
        key = StatusShapeKey(lamp4)
        lamp4.VSPairs(2).RangeStatusSuffix = " %"
        Assert.NotEqual(key, StatusShapeKey(lamp4))
        Assert.Equal("", StatusShapeKey(New DeviceClass))
    End Sub

    <Fact>
    Sub TheStatusOfAnyValue()
        ' The status is worked out for the value given, not the device's own: Lamp(100) at 0 reads
        ' Off.
        Assert.Equal("Off", GetStatusForValue(Lamp(100), 0))
        Assert.Equal("Dim 40%", GetStatusForValue(Lamp(100, 4), 40))
        ' 150 matches no pair on this Switch, so its number comes back as text.
        Assert.Equal("150", GetStatusForValue(Switch(0, 3, "Off", "On"), 150))
    End Sub
End Class
