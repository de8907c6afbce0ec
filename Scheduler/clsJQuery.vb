''' <summary>
''' The jQuery controls of the web pages.
''' </summary>
Public Class clsJQuery
    ''' <summary>
    ''' A button that opens its url, or else posts its name to its page.
    ''' </summary>
    Public Class jqButton
        Public url As String = ""
        Public urlNewWindow As Boolean
        Private ReadOnly name, label, page As String
        Private ReadOnly submit As Boolean

        Public Sub New(name As String, label As String, page As String, submit As Boolean)
            Me.name = name
            Me.label = label
            Me.page = page
            Me.submit = submit
        End Sub

        ''' <summary>
        ''' The button's HTML.
        ''' </summary>
        Public Function Build() As String
            Dim click As String = "$.post('/" & page & "', {id: '" & name & "'})"
            If url <> "" Then click = If(urlNewWindow, "window.open('" & url & "')", "location.href='" & url & "'")
            Return "<button type='" & If(submit, "submit", "button") & "' id='" & name & "' onclick=""" & click & """>" & label & "</button>"
        End Function
    End Class
End Class
