''' <summary>
''' StateObject hands back queued WebSocket frames one per read in queue order, skipping empty and
''' Nothing frames, and a new object deletes a leftover temp post file carrying its index.
''' </summary>
Public Class StateObjectTests
    <Fact>
    Sub WebSocketFramesComeOutInOrder()
        Dim state As New StateObject
        state.QueueMyHSWebSocketData({1})
        state.QueueMyHSWebSocketData({})
        state.QueueMyHSWebSocketData(Nothing)
        state.QueueMyHSWebSocketData({2, 3})

        Assert.Equal(New Byte() {1}, state.ReadMyHSWebSocketData(0))
        Assert.Equal(New Byte() {2, 3}, state.ReadMyHSWebSocketData(0))
        Dim started As Date = Now
        ' With nothing queued, a read given 300 returns Nothing only after at least 250 ms.
        Assert.Null(New StateObject().ReadMyHSWebSocketData(300))
        Assert.True((Now - started).TotalMilliseconds >= 250)
    End Sub

    <Fact>
    Sub ALeftoverTempPostFileOfTheSameIndexIsRemoved()
        ' The next object's index is the shared counter plus one, so the file exists before the
        ' constructor runs.
        Dim post As String = FixPath(gExePath & "\temp\post" & (StateObject.file_index_counter + 1))
        Directory.CreateDirectory(Path.GetDirectoryName(post))
        File.WriteAllText(post, "left over")

        Dim state As New StateObject

        Assert.Equal(post, FixPath(gExePath & "\temp\post" & state.file_index))
        Assert.False(File.Exists(post))
    End Sub
End Class
