Imports Oracle.DataAccess.Client
Imports TORTERIO.TORTERIOTools

''' <summary>
''' One connection to an Oracle data source through ODP.NET. Statements that fail are reported through
''' TORTERIOMessaging, but for RunQuerySkalar, whose errors go to the caller.
''' </summary>
Public Class TORTERIOOraDB

    Private ReadOnly con As OracleConnection

    Public ReadOnly Property Connected As Boolean

    ''' <summary>A bind value for SaveGeom, bound by its name.</summary>
    Public Class TORTERIOParameter
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal Name As String, ByVal Value As Object)
            Me.Name = Name
            Me.Value = Value
        End Sub
    End Class

    Public Sub New(ByVal TNS As String, ByVal User As String, ByVal Password As String)
        Try
            con = New OracleConnection("Data Source=" & TNS & ";User Id=" & User & ";Password=" & Password)
            con.Open()
            _Connected = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Keine Verbindung zu " & TNS, "TORTERIOOraDB", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        End Try
    End Sub

    ''' <summary>Returns the rows changed, or -1 when the statement fails.</summary>
    Public Function RunNonQuery(ByVal sql As String) As Integer
        Try
            Using cmd As New OracleCommand(sql, con)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei: " & sql, "TORTERIOOraDB-->RunNonQuery", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return -1
        End Try
    End Function

    Public Function RunQuerySkalar(ByVal sql As String) As Object
        Using cmd As New OracleCommand(sql, con)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs sql with the parameters bound by name; a torterioOraGeom goes as MDSYS.SDO_GEOMETRY.</summary>
    Public Function SaveGeom(ByVal sql As String, ByVal params As List(Of TORTERIOParameter)) As Boolean
        Try
            Using cmd As New OracleCommand(sql, con)
                cmd.BindByName = True
                For Each p In params
                    Dim op As New OracleParameter(p.Name, p.Value)
                    If TypeOf p.Value Is Geo.torterioOraGeom Then
                        op.OracleDbType = OracleDbType.Object
                        op.UdtTypeName = "MDSYS.SDO_GEOMETRY"
                    End If
                    cmd.Parameters.Add(op)
                Next
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei: " & sql, "TORTERIOOraDB-->SaveGeom", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>True when the table DARSTELLUNG has a column of this name.</summary>
    Public Function CheckField(ByVal name As String) As Boolean
        Try
            Using cmd As New OracleCommand("SELECT * FROM DARSTELLUNG WHERE 1=0", con), reader = cmd.ExecuteReader()
                For i = 0 To reader.FieldCount - 1
                    If String.Equals(reader.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End Using
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler beim Prüfen der Spalte " & name, "TORTERIOOraDB-->CheckField", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
        End Try
        Return False
    End Function

    Public Sub close()
        If Not con Is Nothing Then con.Close()
    End Sub

    ''' <summary>True when ODP.NET (the assembly Oracle.DataAccess) can be loaded.</summary>
    Public Shared Function ODPInstalled() As Boolean
        Try
            Return Not Reflection.Assembly.Load("Oracle.DataAccess") Is Nothing
        Catch
            Return False
        End Try
    End Function

End Class
