' The test harness: a TNS_ADMIN folder with ORAC.db and FLTEST.db made from src/darstellung.sql (one for the run,
' as cMain keeps its connection), the active document, and message boxes closed from a WinForms timer.
Imports System.Reflection
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    ''' <summary>
    ''' MakeFolder runs here once, when the module is first initialised; it builds both databases
    ''' and sets TNS_ADMIN, so the plug-in finds no database before some Harness member has been
    ''' used.
    ''' </summary>
    Public ReadOnly Folder As String = MakeFolder()
    Public ReadOnly Plugin As Assembly = GetType(cMain).Assembly

    Private Function MakeFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath, "brinoro-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        ' darstellung.sql is read from beside the test assembly, which is found through CodeBase.
        Dim schema = File.ReadAllText(Path.Combine(Path.GetDirectoryName(New Uri(GetType(Harness).Assembly.CodeBase).LocalPath), "darstellung.sql"))
        For Each name In {"ORAC", "FLTEST"}
            Exec(name, schema, dir)
        Next
        ' Only ORAC gets ATT_NR, the column the attribute test fills from attribute NR.
        Exec("ORAC", "ALTER TABLE DARSTELLUNG ADD COLUMN ATT_NR VARCHAR2(20)", dir)
        Environment.SetEnvironmentVariable("TNS_ADMIN", dir)
        Return dir
    End Function

    ''' <summary>
    ''' MakeFolder passes dir because Folder is still Nothing while its own initialiser runs.
    ''' </summary>
    Public Sub Exec(name As String, sql As String, Optional dir As String = Nothing)
        Using con As New SqliteConnection("Data Source=" & Path.Combine(If(dir, Folder), name & ".db")), cmd As New SqliteCommand(sql, con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Each row's columns joined by '|'.</summary>
    Public Function Rows(sql As String, Optional name As String = "ORAC") As List(Of String)
        Dim res As New List(Of String)
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Folder, name & ".db")), cmd As New SqliteCommand(sql, con)
            con.Open()
            Using r = cmd.ExecuteReader
                While r.Read
                    ' InvariantCulture prints 3.3 with a point in any culture, and DBNull converts
                    ' to an empty string, so a null column shows as nothing between two bars.
                    res.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Empties DARSTELLUNG and makes db the active document.</summary>
    Public Function Open(db As Database) As Document
        ' Only ORAC's DARSTELLUNG is emptied; GEOMTEST in FLTEST is left as it is.
        Exec("ORAC", "DELETE FROM DARSTELLUNG")
        Core.Application.DocumentManager.MdiActiveDocument = New Document("sample.dwg", db)
        Return Core.Application.DocumentManager.MdiActiveDocument
    End Function

    Public Function ModelSpace(db As Database) As List(Of Entity)
        Using tr = db.TransactionManager.StartTransaction
            Return TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForRead).Cast(Of ObjectId).Select(Function(id) DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity)).ToList
        End Using
    End Function

    ''' <summary>Runs job, closing every message box it opens; returns their texts.</summary>
    Public Function WithBoxes(job As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' A Forms timer ticks only while a message loop runs on this thread, which a modal box
        ' supplies; each tick closes the open boxes so that job can go on.
        Using timer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' Boxes are matched by type name and their text is read from a private field
                    ' by reflection; ToList copies the forms first, because closing a form changes
                    ' OpenForms.
                    For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToList
                        texts.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                        f.Close()
                    Next
                End Sub
            timer.Start()
            job()
        End Using
        Return texts
    End Function

    ''' <summary>What job reports through Trace.</summary>
    Public Function Traced(job As Action) As String
        Dim text As New StringWriter
        Dim listener As New Diagnostics.TextWriterTraceListener(text)
        Diagnostics.Trace.Listeners.Add(listener)
        Try
            job()
        Finally
            ' Removed even when job throws, so that later tests don't write into this writer.
            Diagnostics.Trace.Listeners.Remove(listener)
        End Try
        Return text.ToString
    End Function
End Module
