Namespace PageBuilderAndMenu
    ''' <summary>
    ''' A page of the web interface: its name, and what its handlers ask the browser to change. The
    ''' page object lives across requests; the host takes and clears both lists after each one.
    ''' </summary>
    Public Class clsPageBuilder
        Public ReadOnly PageName As String
        ''' <summary>Properties to set, by element.</summary>
        Public ReadOnly propertySet As New Specialized.NameValueCollection
        ''' <summary>Commands for the page, such as popmessage and newpage.</summary>
        Public ReadOnly pageCommands As New Specialized.NameValueCollection

        Public Sub New(pagename As String)
            Me.PageName = pagename
        End Sub
    End Class

    Public Class SetupLayout
        ''' <summary>The setup page's tabs.</summary>
        Public Class TabLayoutHolder
        End Class
    End Class
End Namespace
