' Turns a device's value and string into display status text, status HTML and an image path, with
' one path for devices below version 4.0 and another for newer ones that can be converted to a
' modern feature. GetCapiStatus sends old devices to LegacyGetStatus. Both prefer a non-blank
' device string, then the value/status pairs, and on newer devices the modern feature's status
' graphics can override the pair text. HasDiscreteStates and StatusShapeKey read the same graphics
' or pairs: the first decides whether a device has a small fixed set of states, and the second
' fingerprints that set, with HashKey reducing the fingerprint to eight hex digits. Several
' methods swallow errors and fall back to the legacy pairs or the raw value.
Imports System.Text
Imports System.Globalization
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices

Namespace Util.Devices
Public Module Status
    ''' <summary>
    ''' Invariant culture formats numbers the same way, for example 0.5 with a point rather than a
    ''' comma, whatever the machine's regional settings, so the shape key does not change with
    ''' locale.
    ''' </summary>
    Private ReadOnly InvC As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Kept for legacy support
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function GetCapiStatus(ByVal dv As Classes.DeviceClass) As CAPI.CAPIStatus
        ' Devices below version 4.0 take the older rules entirely, including the class names and
        ' the image-file search that the path below does not perform.
        If dv.Version < 4.0 Then
            Return LegacyGetStatus(dv)
        End If

        Dim capiStatus As New HomeSeerAPI.CAPI.CAPIStatus()
        Try
            ' The value is recorded before any check, so it is filled in even when the
            ' invalid-value branch returns early.
            capiStatus.Value = dv.HSdevValue
            If dv.InvalidValue Then
                capiStatus.ClassName = "tablecellunknown"
                capiStatus.Status = "Unknown/Invalid"
                capiStatus.StatusHTML = "Unknown/Invalid"
                capiStatus.ImageFile = "/images/HomeSeer/status/unknown.png"
                Return capiStatus
            End If

            ' With NO_STATUS set, both text fields are emptied. The image still comes from the
            ' graphic pairs, because an empty StatusHTML does not start with <img.
            If Not dv.dvMISC_Check(Enums.dvMISC.NO_STATUS) Then
                Dim statusText = dv.HSdevString
                ' A non-blank device string wins outright; the pairs and the modern feature are
                ' consulted only when it is blank or whitespace.
                If String.IsNullOrWhiteSpace(statusText) Then
                    ' If VSPairs is Nothing, the null-conditional comparison yields Nothing, which
                    ' If treats as false, so the pair lookup is skipped.
                    If dv.VSPairs?.CountStatus > 0 Then
                        statusText = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        ' A leading tilde is removed from the pair text before display.
                        If statusText.StartsWith("~") Then statusText = statusText.Substring(1)
                    End If
                    Dim modernDisplay As HomeSeer.PluginSdk.Devices.HsFeature = Nothing
                    Try
                        ' A conversion failure is logged as a warning and leaves modernDisplay
                        ' Nothing, so the pair text, possibly still blank, is used.
                        modernDisplay = Converters.ToModernFeature(dv)
                    Catch ex As Exception
                        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Error displaying device (1) " + DeviceName(dv, False, False, False) + ":" + ex.Message +
                                         " Check with the owner of the plugin that created this device.")
                    End Try

                    ' A non-empty displayed status from the converted feature replaces the pair
                    ' text; an empty or missing one keeps it.
                    If modernDisplay IsNot Nothing Then
                        If modernDisplay.DisplayedStatus IsNot Nothing Then
                            If modernDisplay.DisplayedStatus <> "" Then
                                statusText = modernDisplay.DisplayedStatus
                            End If
                        End If
                    End If
                End If

                capiStatus.StatusHTML = statusText
                ' Status is the plain-text form: <br> tags become line breaks before the remaining
                ' HTML is stripped, while StatusHTML keeps the markup.
                capiStatus.Status = StripHTML(statusText.Replace("<br>", vbCrLf), True)
            Else
                capiStatus.Status = ""
                capiStatus.StatusHTML = ""
            End If

            Dim imgname = capiStatus.StatusHTML.Trim()
            ' When the status HTML is itself an image tag, the image path is taken from its src
            ' attribute instead of from the graphic pairs.
            If imgname.ToLower.StartsWith("<img") Then
                ' Parse out the source of the image
                Dim p As Integer = InStr(imgname.ToLower, "src=")
                If p >= 1 Then    'we probably have an image, get the length
                    ' Adding 5 skips the four characters of src= and the opening quote. For <img
                    ' src='a.png'>, src= is found at 6 and p becomes 11. The closing quote is at
                    ' 16, so Mid takes the 5 characters a.png.
                    p += 5   ' Get past 'src='
                    ' The closing delimiter is searched as a single quote, then a double quote,
                    ' then a backtick. The first kind found after p ends the path, and if none is
                    ' found the image stays empty.
                    Dim e As Integer = InStr(p, imgname, "'")
                    If e = 0 Then
                        e = InStr(p, imgname, """")
                    End If
                    If e = 0 Then
                        e = InStr(p, imgname, "`")
                    End If
                    If e = 0 Then
                        capiStatus.ImageFile = ""
                    Else
                        capiStatus.ImageFile = Mid(imgname, p, e - p)
                    End If
                Else
                    capiStatus.ImageFile = ""
                End If
            Else
                ' NOTE: Do not set to StatusHTML as this will be an IMG that holds only the name of the image
                capiStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
            End If
        Catch ex As Exception
            ' Any exception is logged, and whatever fields were already set are returned rather
            ' than rethrown.
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Error displaying device (2) " + DeviceName(dv, False, False, False) + ":" + ex.Message)
        End Try

        Return capiStatus
    End Function

    ''' <summary>
    ''' Returns the status graphic label for the feature's current value, passing
    ''' AdditionalStatusData along as an array. It returns Nothing when there is no graphic for the
    ''' value or when the label lookup fails or throws.
    ''' </summary>
    Friend Function GetStatusForFeature(feature As HomeSeer.PluginSdk.Devices.HsFeature) As String
        If feature.HasGraphicForValue(feature.Value) Then
            Dim graphicList As List(Of StatusGraphic) = feature.StatusGraphics.Values
            ' An empty graphic list leaves nothing to index, so Nothing is returned.
            If graphicList.Count > 0 Then
                Dim sg = feature.StatusGraphics(feature.Value)
                If sg IsNot Nothing Then
                    Dim label As String = Nothing
                    Try
                        If sg.TryGetLabelForValue(label, feature.Value, feature.AdditionalStatusData?.ToArray()) Then
                            Return label
                        End If
                    Catch ex As Exception
                        'Fall back to old method
                    End Try
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True when a device has a discrete set of named states (buttons / preset list).
    ''' Uses the numeric version as the threshold.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="maxStates">Max discrete states to show buttons for (default 12).</param>
    ''' <returns></returns>
    Public Function HasDiscreteStates(dv As Classes.DeviceClass, Optional maxStates As Integer = 12) As Boolean
        If dv Is Nothing Then Return False
        Try
            ' Devices flagged NO_STATUS never count as discrete, whatever their pairs hold.
            If dv.dvMISC_Check(Enums.dvMISC.NO_STATUS) Then Return False

            ' Modern (v4+) path: use StatusGraphics
            If dv.Version >= 4.0 Then
                Try
                    Dim modernFeature As HomeSeer.PluginSdk.Devices.HsFeature = Converters.ToModernFeature(dv)
                    If modernFeature IsNot Nothing AndAlso modernFeature.StatusGraphics IsNot Nothing Then
                        Dim sgList As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) = modernFeature.StatusGraphics.Values
                        ' An empty or missing graphic list, or a failed conversion, falls through
                        ' to the VSPairs check below instead of returning.
                        If sgList IsNot Nothing AndAlso sgList.Count > 0 Then
                            Dim cnt = 0
                            For Each sg As HomeSeer.PluginSdk.Devices.StatusGraphic In sgList
                                If sg Is Nothing Then Continue For
                                ' Any range entry disqualifies the device, even alongside fixed
                                ' values. Otherwise the count must be from 2 to maxStates: with
                                ' the default 12, On and Off give True, while a single entry or 13
                                ' entries give False.
                                If sg.IsRange Then Return False
                                cnt += 1
                            Next
                            Return (cnt > 1 AndAlso cnt <= maxStates)
                        End If
                    End If
                Catch
                    ' Fall through to legacy evaluation.
                End Try
            End If

            ' Legacy v3 path: VSPairs
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                Dim cnt = 0
                ' The same rule is applied to the status pairs: a range pair returns False, and 2
                ' to maxStates fixed pairs return True.
                For Each p As VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs()
                    If p Is Nothing Then Continue For
                    If p.PairType = VSVGPairs.VSVGPairType.Range Then Return False
                    cnt += 1
                Next
                Return (cnt > 1 AndAlso cnt <= maxStates)
            End If
        Catch
        End Try
        ' Reached when there are no status pairs, or after any exception, which the outer Catch
        ' swallows.
        Return False
    End Function

    ''' <summary>
    ''' Deterministic content fingerprint of a device's discrete fixed-value
    ''' status states. Changes when any state is added/removed/retargeted, so it
    ''' can be used as a client-side re-render guard without coupling two
    ''' independently-timed enumerations.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    Public Function StatusShapeKey(dv As Classes.DeviceClass) As String
        If dv Is Nothing Then Return ""
        Try
            ' Each state becomes a record ending in a semicolon: S|value|label for a fixed value,
            ' and R|min|max|offset|divisor|decimals|prefix|suffix for a range. A device with 0 Off
            ' and 100 On builds S|0|Off;S|100|On; before hashing.
            Dim sb As New StringBuilder()
            If dv.Version >= 4.0 Then
                Try
                    Dim modernFeature As HomeSeer.PluginSdk.Devices.HsFeature = Converters.ToModernFeature(dv)
                    If modernFeature IsNot Nothing AndAlso modernFeature.StatusGraphics IsNot Nothing Then
                        Dim sgList As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) = modernFeature.StatusGraphics.Values
                        If sgList IsNot Nothing AndAlso sgList.Count > 0 Then
                            For Each sg As HomeSeer.PluginSdk.Devices.StatusGraphic In sgList
                                If sg Is Nothing Then Continue For
                                If sg.IsRange AndAlso sg.TargetRange IsNot Nothing Then
                                    Dim ra = sg.TargetRange
                                    ' The R format gives round-trip text for doubles, so a change
                                    ' in any bound or scale alters the key. A null prefix or
                                    ' suffix is written as empty.
                                    sb.Append("R|").Append(ra.Min.ToString("R", InvC)).Append("|").Append(ra.Max.ToString("R", InvC)).
                                       Append("|").Append(ra.Offset.ToString("R", InvC)).Append("|").Append(ra.Divisor.ToString("R", InvC)).
                                       Append("|").Append(ra.DecimalPlaces.ToString(InvC)).Append("|").Append(If(ra.Prefix, "")).
                                       Append("|").Append(If(ra.Suffix, "")).Append(";")
                                Else
                                    sb.Append("S|").Append(sg.Value.ToString("R", InvC)).Append("|").Append(If(sg.Label, "")).Append(";")
                                End If
                            Next
                            ' Records follow list order, so reordering the same states also
                            ' changes the key.
                            Return HashKey(sb.ToString())
                        End If
                    End If
                Catch
                End Try
            End If

            ' Reached for devices below 4.0, or when the modern feature had no graphics or threw.
            ' The legacy pairs are encoded with the same record layout.
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                For Each p As VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs()
                    If p Is Nothing Then Continue For
                    If p.PairType = VSVGPairs.VSVGPairType.Range Then
                        sb.Append("R|").Append(p.RangeStart.ToString("R", InvC)).Append("|").Append(p.RangeEnd.ToString("R", InvC)).
                           Append("|").Append(p.ValueOffset.ToString("R", InvC)).Append("|").Append(p.RangeStatusDivisor.ToString("R", InvC)).
                           Append("|").Append(p.RangeStatusDecimals.ToString(InvC)).Append("|").Append(If(p.RangeStatusPrefix, "")).
                           Append("|").Append(If(p.RangeStatusSuffix, "")).Append(";")
                    Else
                        sb.Append("S|").Append(p.Value.ToString("R", InvC)).Append("|").Append(If(p.Status, "")).Append(";")
                    End If
                Next
                ' With no usable pairs the builder stays empty and an empty string is returned,
                ' the same as for a null device or any exception.
                If sb.Length > 0 Then Return HashKey(sb.ToString())
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Hashes the text one UTF-16 code unit at a time: XOR the unit into the running value,
    ''' multiply by the fixed constant, and keep the low 32 bits. Because h stays below 2^32 and the
    ''' multiplier below 2^25, the ULong product cannot overflow before the mask. The result is
    ''' always eight lowercase hex digits.
    ''' </summary>
    Private Function HashKey(text As String) As String
        Dim h As ULong = &H811C9DC5UL
        For i As Integer = 0 To text.Length - 1
            h = h Xor CULng(AscW(text(i)))
            h = (h * &H1000193UL) And &HFFFFFFFFUL
        Next
        Return h.ToString("x8", InvC)
    End Function

    ''' <summary>
    ''' Gives plain-text status for any given value, not only the current one. It tries the modern
    ''' status graphic label first, then the status pairs, then the value's own text.
    ''' </summary>
    Public Function GetStatusForValue(dv As Classes.DeviceClass, value As Double) As String
        If dv Is Nothing Then Return ""
        Try
            ' NO_STATUS devices skip all lookups and show the raw number, formatted with the
            ' current culture rather than the invariant one.
            If dv.dvMISC_Check(Enums.dvMISC.NO_STATUS) Then Return value.ToString()

            ' Try modern status graphics
            If dv.Version >= 4.0 Then
                Try
                    Dim modernFeature As HomeSeer.PluginSdk.Devices.HsFeature = Converters.ToModernFeature(dv)
                    If modernFeature IsNot Nothing AndAlso modernFeature.StatusGraphics IsNot Nothing Then
                        ' Only values that the graphics collection contains are labelled here;
                        ' other values fall through to the pairs.
                        If modernFeature.StatusGraphics.ContainsValue(value) Then
                            Dim additional As String() = Nothing
                            ' A failure reading the extra status data leaves it Nothing rather
                            ' than abandoning the label.
                            Try
                                If modernFeature.AdditionalStatusData IsNot Nothing Then additional = modernFeature.AdditionalStatusData.ToArray()
                            Catch ex As Exception
                            End Try
                            Dim sg = modernFeature.StatusGraphics(value)
                            If sg IsNot Nothing Then
                                Dim label = sg.GetLabelForValue(value, additional)
                                ' A label that is empty or only spaces is treated as missing.
                                If Not String.IsNullOrEmpty(label) AndAlso Not String.IsNullOrEmpty(label.Trim()) Then
                                    Return StripHTML(label.Replace("<br>", vbCrLf), True)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Fall through to legacy
                End Try
            End If

            ' Fall back to legacy VSPairs
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.CountStatus > 0 Then
                Dim statusText As String = dv.VSPairs.GetString(value, dv.HSScaleText, dv.HSAdditionalDisplayData)
                ' A null pair string is set to empty so the tilde and HTML steps can run, and a
                ' blank result falls through to the raw value.
                If statusText Is Nothing Then statusText = ""
                If statusText.StartsWith("~") Then statusText = statusText.Substring(1)
                statusText = StripHTML(statusText.Replace("<br>", vbCrLf), True)
                If Not String.IsNullOrEmpty(statusText.Trim()) Then Return statusText
            End If
        Catch ex As Exception
        End Try

        ' Default: return the raw value as text
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Builds the full status for pre-4.0 devices. The CSS class comes from the value's control
    ''' use. The text comes from the device string, the status pairs or a fixed value table. The
    ''' image comes from the graphic pairs or from a search of the html folders for a file named
    ''' after the status text.
    ''' </summary>
    Friend Function LegacyGetStatus(ByVal dv As Classes.DeviceClass) As CAPI.CAPIStatus
        Dim capiStatus As New HomeSeerAPI.CAPI.CAPIStatus
        capiStatus.ClassName = "tablecelldefault"
        ' A null device gets the default class and no text.
        If dv Is Nothing Then Return capiStatus
        Dim c As HomeSeerAPI.ePairControlUse = ePairControlUse.Not_Specified

        Dim s As String = dv.HSdevString
        If s Is Nothing Then s = ""
        capiStatus.Value = dv.HSdevValue
        Try
            If dv.InvalidValue Then
                capiStatus.ClassName = "tablecellunknown"
                capiStatus.Status = "Unknown"
                capiStatus.StatusHTML = "Unknown"
                capiStatus.ImageFile = "/images/HomeSeer/status/unknown.png"
                Return capiStatus
            End If

            ' The class from the control use is provisional: a non-blank device string below
            ' replaces it with tablecellcustom, and other control uses keep tablecelldefault.
            c = dv.VSPairs.GetControlUse(dv.HSdevValue)
            Select Case c
                Case ePairControlUse._On, ePairControlUse._On_Alternate : capiStatus.ClassName = "tablecellon"
                Case ePairControlUse._Off : capiStatus.ClassName = "tablecelloff"
                Case ePairControlUse._Dim : capiStatus.ClassName = "tablecelldim"
            End Select

            Dim a As String
            Dim stat As String = s
            If stat Is Nothing Then stat = ""
            If (Not dv.dvMISC_Check(Enums.dvMISC.NO_STATUS)) Then
                Dim dim_amount As Double
                If Not String.IsNullOrEmpty(stat.Trim) Then
                    capiStatus.ClassName = "tablecellcustom"
                    capiStatus.StatusHTML = stat
                    capiStatus.Status = StripHTML(stat.Replace("<br>", vbCrLf), True)

                ElseIf dv.VSPairs.CountStatus > 0 Then
                    ' the string was blank or we want the string status
                    stat = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
                    If stat Is Nothing Then stat = ""
                    If stat.StartsWith("~") Then stat = stat.Substring(1)
                    capiStatus.StatusHTML = stat
                    capiStatus.Status = StripHTML(stat.Replace("<br>", vbCrLf), True)

                Else
                    ' Used without a device string or status pairs: 99, 100 and 255 give On, 1 to
                    ' 98 give Dim, and 0 gives Off. Any other value, including a fraction such as
                    ' 98.5, gives Unknown. For example, 50 becomes "Dim 50&#37;", the entity for
                    ' the percent sign.
                    Select Case dv.HSdevValue
                        Case 99, 100, 255
                            stat = "On"
                        Case 1 To 98
                            dim_amount = dv.HSdevValue : If dim_amount > 100 Then dim_amount = 100
                            stat = "Dim " + dim_amount.ToString + "&#37;"
                        Case 0
                            stat = "Off"
                        Case Else
                            stat = "Unknown"
                    End Select
                    capiStatus.StatusHTML = stat
                    capiStatus.Status = StripHTML(stat.Replace("<br>", vbCrLf), True)
                End If
            End If

            ' Null text fields are set to empty here so the image step can trim them.
            If capiStatus.StatusHTML Is Nothing Then capiStatus.StatusHTML = ""
            If capiStatus.Status Is Nothing Then capiStatus.Status = ""

            stat = capiStatus.StatusHTML
            If stat Is Nothing Then stat = ""
            If (Not String.IsNullOrEmpty(stat.Trim)) Then
                ' The candidate file name is the status HTML with spaces removed, lowercased, plus
                ' .gif. For example, Off gives off.gif and Dim 50&#37; gives dim50&#37;.gif.
                a = Replace(stat.Trim, " ", "").ToLower() + ".gif"
                ' When the lowered name contains <img, the status is an image tag, and the src
                ' parse in the Else branch is used instead.
                If InStr(1, a, "<img") = 0 Then
                    capiStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                    If capiStatus.ImageFile Is Nothing Then capiStatus.ImageFile = ""
                    ' The file search runs only when the graphic pairs give no image for the
                    ' value. Four folders are probed in a fixed order, first as .gif, then .png,
                    ' then .jpg. The first existing file sets a web path, and no match leaves the
                    ' image empty.
                    If String.IsNullOrEmpty(capiStatus.ImageFile.Trim) Then
                        ' Names containing characters not allowed in file names, or longer than
                        ' 250 characters, skip the search and jump to endsub with no image.
                        If a.Contains(":") Or a.Contains("\") Or a.Contains("*") Or a.Contains("?") Or
                                a.Contains("<") Or a.Contains(">") Or a.Contains("|") Or a.Length > 250 Then
                            'ignore invalud filenames or filenames longer that 250 chars
                            GoTo endsub
                        ElseIf IO.File.Exists(FixPath(gExePath & "\html\" & a)) Then
                            capiStatus.ImageFile = a
                        ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & a)) Then
                            capiStatus.ImageFile = "/images/" & a
                        ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & a)) Then
                            capiStatus.ImageFile = "/images/HomeSeer/status/" & a
                        ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & a)) Then
                            capiStatus.ImageFile = "/images/HomeSeer/ui/" & a
                        Else
                            'try png file
                            a = a.Replace(".gif", ".png")
                            ' Only the .gif in the name is swapped, so the same four folders are
                            ' retried with .png, and then with .jpg.
                            If IO.File.Exists(FixPath(gExePath & "\html\" & a)) Then
                                capiStatus.ImageFile = a
                            ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & a)) Then
                                capiStatus.ImageFile = "/images/" & a
                            ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & a)) Then
                                capiStatus.ImageFile = "/images/HomeSeer/status/" & a
                            ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & a)) Then
                                capiStatus.ImageFile = "/images/HomeSeer/ui/" & a
                            Else
                                'try jpg file
                                a = a.Replace(".png", ".jpg")
                                If IO.File.Exists(FixPath(gExePath & "\html\" & a)) Then
                                    capiStatus.ImageFile = a
                                ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & a)) Then
                                    capiStatus.ImageFile = "/images/" & a
                                ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & a)) Then
                                    capiStatus.ImageFile = "/images/HomeSeer/status/" & a
                                ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & a)) Then
                                    capiStatus.ImageFile = "/images/HomeSeer/ui/" & a
                                Else
                                End If
                            End If
                        End If
                    End If
                Else
                    Dim p As Integer = InStr(stat.ToLower, "src=")
                    If p >= 1 Then    'we probably have an image, get the length
                        p += 5   ' Get past 'src='
                        Dim e As Integer = InStr(p, stat, "'")
                        If e = 0 Then
                            e = InStr(p, stat, """")
                        End If
                        If e = 0 Then
                            e = InStr(p, stat, "`")
                        End If
                        If e = 0 Then
                            capiStatus.ImageFile = ""
                        Else
                            capiStatus.ImageFile = Mid(stat, p, e - p)
                        End If
                    Else
                        capiStatus.ImageFile = ""
                    End If
                End If

            Else
                ' With NO_STATUS set, the image comes only from the graphic pairs, with no file
                ' search.
                capiStatus.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
                If capiStatus.ImageFile Is Nothing Then capiStatus.ImageFile = ""
                If String.IsNullOrEmpty(capiStatus.ImageFile.Trim) Then
                End If
            End If
endsub:
            ' This writes back to the device, replacing a null interface with an empty string.
            If dv.HSInterface Is Nothing Then dv.HSInterface = ""

            ' NO_STATUS_GRAPHIC clears any image found above, including after the endsub jump.
            If dv.dvMISC_Check(Enums.dvMISC.NO_STATUS_GRAPHIC) Then capiStatus.ImageFile = ""
        Catch ex As Exception
            ' Errors are logged, and the partly filled status is still returned.
            WriteMon("Error", "Exception in GetStatus for " & DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' An image path that is only .gif, in any case and with surrounding spaces, is cleared.
        If capiStatus.ImageFile.Trim.ToLower = ".gif" Then
            capiStatus.ImageFile = ""
        End If
        Return capiStatus
    End Function

    ''' <summary>
    ''' Invalid values get the unknown image; otherwise the graphic pairs decide, with no HTML
    ''' parsing or folder search.
    ''' </summary>
    Friend Function GetStatusImagePath(dv As Classes.DeviceClass) As String
        If dv.InvalidValue Then Return "/images/HomeSeer/status/unknown.png"

        Return dv.VGPairs.GetGraphic(dv.HSdevValue)
    End Function

    ''' <summary>
    ''' Returns status text in the same order as GetCapiStatus: the invalid marker, empty for
    ''' NO_STATUS, a non-blank device string, then the pair text. Unlike GetCapiStatus, the result
    ''' keeps its HTML, and the modern override uses the status graphic label for the current value
    ''' rather than the displayed status.
    ''' </summary>
    Friend Function GetStatus(dv As Classes.DeviceClass) As String
        If dv.InvalidValue Then Return "Unknown/Invalid"
        If dv.dvMISC_Check(Enums.dvMISC.NO_STATUS) Then Return ""

        Dim s = dv.HSdevString
        If Not String.IsNullOrWhiteSpace(s) Then Return s
        If dv.VSPairs?.CountStatus > 0 Then
            s = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
            If s.StartsWith("~") Then s = s.Substring(1)
        End If

        If dv.Version < 4.0 Then
            Return s
        End If

        ' For 4.0 and later, the pair text is replaced only when the feature has a graphic for its
        ' value, the device's graphic collection is non-empty and the label lookup succeeds;
        ' otherwise the pair text is returned.
        Dim modernFeature As HomeSeer.PluginSdk.Devices.HsFeature = Converters.ToModernFeature(dv)

        If Not modernFeature.HasGraphicForValue(modernFeature.Value) Then
            Return s
        End If

        Dim graphicCollection = Graphics.GetStatusGraphicCollection(dv)
        If Not graphicCollection.Count > 0 Then
            Return s
        End If

        Dim statusGraphic = modernFeature.StatusGraphics(modernFeature.Value)
        If statusGraphic IsNot Nothing Then
            Dim label As String = Nothing
            If statusGraphic.TryGetLabelForValue(label, modernFeature.Value, modernFeature.AdditionalStatusData?.ToArray()) Then
                s = label
            End If
        End If

        Return s
    End Function

End Module
End Namespace
