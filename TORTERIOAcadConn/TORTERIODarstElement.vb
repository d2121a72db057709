''' <summary>
''' An entity chosen for export: its internal id, its ObjectId, whether it is to be left out, its attributes.
''' </summary>
Public Class TORTERIODarstElement
    Public IntID As String
    Public AcadObjID As ObjectId
    Public toDelete As Boolean
    Public Atts As NameValueCollection

    Public Sub New(ByVal IntID As String, ByVal AcadObjID As ObjectId, ByVal toDelete As Boolean, ByVal Atts As NameValueCollection)
        Me.IntID = IntID
        Me.AcadObjID = AcadObjID
        Me.toDelete = toDelete
        Me.Atts = Atts
    End Sub
End Class
