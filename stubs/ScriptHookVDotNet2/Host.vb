' Stand-in for the script host's own part, kept apart from its API: it loads the scripts of a
' scripts folder, runs frames on the game clock, takes the player's control presses and cheat
' strings, and stops the scripts.
Imports System.IO
Imports System.Reflection
Imports GTA

Namespace ScriptHost
    Public Class Host
        ''' <summary>
        ''' Game time of one frame, in milliseconds.
        ''' </summary>
        Public Const FrameTime As Integer = 25
        Public ReadOnly Scripts As New List(Of Script)

        ''' <summary>
        ''' Loads every Script class of every assembly in the folder, as the host loads its scripts
        ''' folder.
        ''' </summary>
        Public Sub Load(folder As String)
            For Each file As String In Directory.GetFiles(folder, "*.dll")
                For Each type As Type In Assembly.LoadFrom(file).GetTypes()
                    If type.IsSubclassOf(GetType(Script)) AndAlso Not type.IsAbstract Then
                        Scripts.Add(CType(Activator.CreateInstance(type), Script))
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Each frame moves the game clock on and gives every script its turn.
        ''' </summary>
        Public Sub RunFrames(count As Integer)
            For frame As Integer = 1 To count
                GameState.Time += FrameTime
                For Each script As Script In Scripts
                    script.RunFrame()
                Next
                GameState.Control = -1
                GameState.Cheat = Nothing
            Next
        End Sub

        Public Sub Press(control As Integer)
            GameState.Control = control
            RunFrames(1)
        End Sub

        Public Sub TypeCheat(text As String)
            GameState.Cheat = text
            RunFrames(1)
        End Sub

        ''' <summary>
        ''' Raises Aborted on every script and runs none of them any more.
        ''' </summary>
        Public Sub Abort()
            For Each script As Script In Scripts
                Try
                    script.Abort()
                Catch ex As Exception
                    Console.Error.WriteLine(ex)
                End Try
            Next
            Scripts.Clear()
        End Sub
    End Class
End Namespace
