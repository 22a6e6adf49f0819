' Picks the first existing drawing file named on the command line and routes it to the app. On
' first start the path is kept in a shared field that other code reads with GetPendingFilePath and
' resets with ClearPendingFilePath. When the app is launched again, the running main form is
' restored, activated and, if it is a Form1, told to open the file directly.
Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Stays Nothing until a startup argument qualifies, and again after ClearPendingFilePath.
        ''' </summary>
        Private Shared _pendingFilePath As String = Nothing

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Dim filePath As String = FindFileInArgs(e.CommandLine)
            If filePath IsNot Nothing Then _pendingFilePath = filePath
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Dim filePath As String = FindFileInArgs(e.CommandLine)
            If MainForm IsNot Nothing Then
                If MainForm.WindowState = FormWindowState.Minimized Then MainForm.WindowState = FormWindowState.Normal
                MainForm.Activate()
                MainForm.BringToFront()
                ' If the main form is not a Form1, the path is dropped and the window is only
                ' brought forward.
                If TypeOf MainForm Is Global.WelveZa.Form1 AndAlso filePath IsNot Nothing Then DirectCast(MainForm, Global.WelveZa.Form1).OpenFileFromCommandLine(filePath)
            End If
        End Sub

        Private Function FindFileInArgs(args As IEnumerable(Of String)) As String
            If args Is Nothing Then
                Return Nothing
            Else
                ' Returns only the first existing .dxf, .jalmelio2d or .sat2d file. Any argument that
                ' throws is skipped.
                For Each arg As String In args
                    ' Blank arguments are skipped without touching the file system.
                    If String.IsNullOrWhiteSpace(arg) Then
                    Else
                        Try
                            If IO.File.Exists(arg) Then
                                ' Lowercasing makes the check case-insensitive, so "Plan.DXF"
                                ' gives ".dxf" and matches.
                                Dim ext As String = IO.Path.GetExtension(arg).ToLower()
                                If ext = ".dxf" OrElse ext = ".jalmelio2d" OrElse ext = ".sat2d" Then Return arg
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                Return Nothing
            End If
        End Function

        Public Shared Function GetPendingFilePath() As String
            Return _pendingFilePath
        End Function

        Public Shared Sub ClearPendingFilePath()
            _pendingFilePath = Nothing
        End Sub

    End Class

End Namespace
