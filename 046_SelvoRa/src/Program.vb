''' <summary>
''' Start of the ElvaRia Backup Utility: opens the backup settings and progress form.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New CVBackupForm())
    End Sub
End Module
