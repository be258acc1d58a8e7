Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

''' <summary>
''' Hands a second start's arguments to the copy already running, over a named pipe of the
''' signed-in user's own.
''' </summary>
Public NotInheritable Class InstanceChannel

    Private Sub New()
    End Sub

    ''' <summary>The pipe's name: the app's id and the user name, so two users' copies never meet.</summary>
    Private Shared ReadOnly Property PipeName As String
        Get
            Return $"{AppInfo.AppUserModelId}.{Environment.UserName}"
        End Get
    End Property

    ''' <summary>
    ''' Listens for other copies on a background thread, and runs <paramref name="handler"/> with
    ''' the arguments each one sends on the thread that called this (the UI thread).
    ''' </summary>
    Public Shared Sub StartServer(handler As Action(Of String()))
        ' Captured here, on the UI thread, whose window already installed the Windows Forms context.
        Dim ui = SynchronizationContext.Current
        Dim listener As New Thread(
            Sub()
                Do
                    Try
                        Using pipe As New NamedPipeServerStream(PipeName, PipeDirection.In, 1)
                            pipe.WaitForConnection()
                            Using reader As New StreamReader(pipe)
                                ' The sender closes its end after writing, which ends the text.
                                Dim args = reader.ReadToEnd().Split(ControlChars.NullChar)
                                ui.Post(Sub() handler(args), Nothing)
                            End Using
                        End Using
                    Catch ex As Exception
                        AppLog.Caught(ex)
                        ' A pause, so a pipe that keeps failing doesn't spin this thread.
                        Thread.Sleep(1000)
                    End Try
                Loop
            End Sub) With {.IsBackground = True, .Name = "InstanceChannel"}
        listener.Start()
    End Sub

    ''' <summary>
    ''' Sends <paramref name="args"/> to the running copy. False, without throwing, when no copy
    ''' answers within about a second.
    ''' </summary>
    Public Shared Function TrySend(args As String()) As Boolean
        Try
            Using pipe As New NamedPipeClientStream(".", PipeName, PipeDirection.Out)
                pipe.Connect(1000)
                ' Arguments are separated by NUL, the one character no argument can hold.
                Using writer As New StreamWriter(pipe)
                    writer.Write(String.Join(ControlChars.NullChar, args))
                End Using
            End Using
            Return True
        Catch ex As Exception
            AppLog.Caught(ex)
            Return False
        End Try
    End Function

End Class
