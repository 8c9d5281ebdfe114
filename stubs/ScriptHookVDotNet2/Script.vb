' Stand-in for the script host's GTA.Script: the base class of every script. Each script runs on a
' thread of its own, and the host hands the game to one script at a time, so Wait suspends only the
' script that calls it while the others keep ticking frame by frame.
Imports System.Threading
Imports System.Windows.Forms
Imports ScriptHost

Namespace GTA
    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event Aborted As EventHandler

        <ThreadStatic> Private Shared current As Script
        Private ReadOnly go As New SemaphoreSlim(0)
        Private ReadOnly yielded As New SemaphoreSlim(0)
        Private worker As Thread
        Private inTick As Boolean
        Private resumeAt As Integer

        ''' <summary>
        ''' Suspends the calling script until ms of game time have passed, at least one frame.
        ''' </summary>
        Public Shared Sub Wait(ms As Integer)
            Dim script As Script = current
            If script Is Nothing Then Return
            script.resumeAt = GameState.Time + ms
            script.yielded.Release()
            script.go.Wait()
        End Sub

        ''' <summary>
        ''' The host's part: gives this script its turn in the frame. A script waiting inside its tick
        ''' goes on from its Wait once the time has come; any other starts a new tick.
        ''' </summary>
        Friend Sub RunFrame()
            If inTick AndAlso GameState.Time < resumeAt Then Return
            If worker Is Nothing Then
                worker = New Thread(AddressOf RunTicks) With {.IsBackground = True}
                worker.Start()
            End If
            go.Release()
            yielded.Wait()
        End Sub

        Private Sub RunTicks()
            current = Me
            Do
                go.Wait()
                inTick = True
                Try
                    RaiseEvent Tick(Me, EventArgs.Empty)
                Catch ex As Exception
                    Console.Error.WriteLine(ex)
                End Try
                inTick = False
                yielded.Release()
            Loop
        End Sub

        Friend Sub Abort()
            RaiseEvent Aborted(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
