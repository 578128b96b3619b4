Imports Avalonia

Module Program
    '''Initialization code. Don't use any Avalonia, third-party APIs or any
    '''SynchronizationContext-reliant code before AppMain is called: things aren't initialized
    '''yet and stuff might break.
    Public Property ServerVoorSessie As String = ""
    ''' <summary>
    ''' An empty string means the flag was not given, so the stored setting stays in force.
    ''' </summary>
    Public Property DatabaseVoorSessie As String = ""
    Public Property LayoutsVoorSessie As String = ""

    <STAThread>
    Public Sub Main(args As String())
        ' Flags are matched case-sensitively and each takes the following argument as its value.
        ' If a flag appears twice, the last one wins. "--db" is a short form of "--database".
        For i As Integer = 0 To args.Length - 2
            If args(i).Equals("--server") Then
                ServerVoorSessie = args(i + 1)
            End If
            If args(i).Equals("--database") OrElse args(i).Equals("--db") Then
                DatabaseVoorSessie = args(i + 1)
            End If
            If args(i).Equals("--layouts") Then
                LayoutsVoorSessie = args(i + 1)
            End If
        Next

        ' The full argument list, flags included, is still passed on to Avalonia.
        BuildAvaloniaApp().StartWithClassicDesktopLifetime(args)
    End Sub

    '''Avalonia configuration, don't remove; also used by visual designer.
    Public Function BuildAvaloniaApp() As AppBuilder
        Return AppBuilder.Configure(Of App)() _
            .UsePlatformDetect() _
            .WithInterFont() _
            .LogToTrace()
    End Function

End Module
