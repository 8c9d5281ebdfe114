Imports System.IO
Imports System.Reflection
Imports GTA
Imports GTA.Math
Imports ScriptHost
Imports Xunit

''' <summary>
''' Each test plays a new game from the start, with the scripts loaded as the start loads them.
''' </summary>
Public MustInherit Class GameTest
    Protected Game As Commands
    Protected ReadOnly Folder As String = Path.GetDirectoryName(GetType(Commands).Assembly.Location)

    Protected Sub New()
        StartGame(Language.American)
    End Sub

    ''' <summary>
    ''' The scripts' Shared fields outlive a game in this process: they are set back to what a
    ''' fresh load gives them (defaults, then the Shared initialisers, which read the ini again).
    ''' </summary>
    Protected Sub StartGame(language As Language)
        Environment.CurrentDirectory = Folder
        For Each type As Type In Assembly.LoadFrom(Path.Combine(Folder, "scripts", "ZENDEVIA.dll")).GetTypes()
            For Each field As FieldInfo In type.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If Not field.IsLiteral Then field.SetValue(Nothing, Nothing)
            Next
            If type.TypeInitializer IsNot Nothing Then type.TypeInitializer.Invoke(Nothing, Nothing)
        Next
        Game = New Commands(language)
    End Sub

    ''' <summary>
    ''' What the lines printed: notifications and help texts.
    ''' </summary>
    Protected Function Run(ParamArray lines As String()) As String
        Return String.Concat(lines.Select(Function(line) Game.Run(line)))
    End Function

    ''' <summary>
    ''' The model and offset of what is attached at a place ("BONE" or "hangar BONE").
    ''' </summary>
    Protected Function At(place As String) As String
        Dim entity As Entity = Game.Part(place)
        If entity Is Nothing Then Return "nothing"
        Return entity.Info.Name & " " & entity.AttachOffset.ToString()
    End Function

    Protected Function Count(model As String) As Integer
        Return GameState.Entities.Where(Function(entity) entity.Info.Name = model).Count()
    End Function

    Protected Function HelpText(name As String) As String
        Return "help text: Press ~INPUT_VEH_DUCK~ to " & name & "."
    End Function
End Class
