' Stand-in for the host, AutoCAD: does what AutoCAD does for the plug-in and no more. It opens the sample drawing
' and makes it the active document, loads the plug-in assembly like NETLOAD, creates its IExtensionApplication and
' calls Initialize, runs the commands typed after "Command: " until the end of input, then calls Terminate.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Public Module Program

    Public Function Main(args As String()) As Integer
        Core.Application.DocumentManager.MdiActiveDocument = New Document("sample.dwg", SampleDrawing.Build())
        Dim plugin = Assembly.LoadFrom(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOBrinoRo.dll")))
        Dim apps = plugin.GetTypes.Where(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract).
            Select(Function(t) DirectCast(Activator.CreateInstance(t), IExtensionApplication)).ToList
        apps.ForEach(Sub(a) a.Initialize())
        Do
            Console.Write(vbLf & "Command: ")
            Dim line = Console.ReadLine
            If line Is Nothing Then Exit Do
            If line.Trim <> "" Then RunCommand(plugin, line.Trim)
        Loop
        Console.WriteLine()
        apps.ForEach(Sub(a) a.Terminate())
        Return 0
    End Function

    ''' <summary>Runs the method whose CommandMethod name fits; an error is printed, as AutoCAD shows it.</summary>
    Public Function RunCommand(plugin As Assembly, name As String) As Boolean
        Dim m = plugin.GetTypes.SelectMany(Function(t) t.GetMethods()).
            FirstOrDefault(Function(mi) mi.GetCustomAttributes(Of CommandMethodAttribute).Any(Function(a) String.Equals(a.GlobalName, name, StringComparison.OrdinalIgnoreCase)))
        If m Is Nothing Then
            Console.WriteLine("Unknown command """ & name.ToUpperInvariant & """.  Press F1 for help.")
            Return False
        End If
        Try
            m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(m.DeclaringType)), Nothing)
        Catch ex As TargetInvocationException
            Console.WriteLine(vbLf & "Exception in " & name & ": " & ex.InnerException.Message)
            Return False
        End Try
        Return True
    End Function

End Module
