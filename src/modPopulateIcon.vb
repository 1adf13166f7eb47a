Module modPopulateIcon

    ''' <summary>
    ''' Gives the form the application's own icon, the one of the running executable.
    ''' </summary>
    Public Sub PopulateIcon(frm As Form)
        frm.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
    End Sub

End Module
