Namespace Ogtk3D
    ''' <summary>
    ''' Texts of the log file and of the reminder form. Folder names start and end with a
    ''' separator, because AppLog joins them directly to the folder before and the file name after.
    ''' </summary>
    Friend Class AppLogStrings

        Private Sub New()
        End Sub

        Friend Const LogFilePath As String = "Ogtk3D.log"
        Friend Shared ReadOnly LogBaseFolder As String = IO.Path.DirectorySeparatorChar & "Log" & IO.Path.DirectorySeparatorChar
        Friend Shared ReadOnly LogAppDataFolderName As String = IO.Path.DirectorySeparatorChar & "Ogtk3D" & IO.Path.DirectorySeparatorChar
        Friend Shared ReadOnly TempFolder As String = IO.Path.GetTempPath()
        Friend Const logStep As String = "Step "
        Friend Const WaitingNag As String = "Please wait"
        Friend Const WaitNag As String = "Please wait "
        Friend Const SecondsNag As String = " s"
        Friend Const OkNag As String = "OK"
        Friend Const BrowseError As String = "The link could not be opened."
    End Class
End Namespace
