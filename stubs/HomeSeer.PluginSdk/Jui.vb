' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
' Namespace HomeSeer.Jui.Views: the settings-page views a plugin is handed.

Namespace HomeSeer.Jui.Views

    ''' <summary>
    ''' A view on a settings page.
    ''' </summary>
    Public MustInherit Class AbstractView
    End Class

End Namespace
