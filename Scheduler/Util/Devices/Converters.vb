Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices

Namespace Util.Devices
    ''' <summary>
    ''' A device's status pairs as a modern feature.
    ''' </summary>
    Public Module Converters
        ''' <summary>
        ''' The feature of a device: its value, additional data and status pairs as status graphics.
        ''' </summary>
        Public Function ToModernFeature(dv As Classes.DeviceClass) As HsFeature
            Dim feature As New HsFeature With {.Value = dv.HSdevValue}
            If dv.HSAdditionalDisplayData IsNot Nothing Then feature.AdditionalStatusData = dv.HSAdditionalDisplayData.ToList()
            For Each p As VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs()
                feature.StatusGraphics.Values.Add(ToStatusGraphic(p))
            Next
            Return feature
        End Function

        Friend Function ToStatusGraphic(p As VSVGPairs.VSPair) As StatusGraphic
            Return New StatusGraphic With {
                .Value = p.Value, .Label = p.Status, .IsRange = p.PairType = VSVGPairs.VSVGPairType.Range,
                .TargetRange = New ValueRange With {.Min = p.RangeStart, .Max = p.RangeEnd, .Offset = p.ValueOffset, .Divisor = p.RangeStatusDivisor,
                    .DecimalPlaces = p.RangeStatusDecimals, .Prefix = p.RangeStatusPrefix, .Suffix = p.RangeStatusSuffix}}
        End Function
    End Module

    Public Module Graphics
        ''' <summary>
        ''' The status graphics of a device's feature.
        ''' </summary>
        Public Function GetStatusGraphicCollection(dv As Classes.DeviceClass) As List(Of StatusGraphic)
            Return Converters.ToModernFeature(dv).StatusGraphics.Values
        End Function
    End Module
End Namespace
