Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

Namespace Geo
    ''' <summary>
    ''' Oracle Spatial's MDSYS.SDO_GEOMETRY: the geometry type, the element info triplets and the ordinates.
    ''' </summary>
    Public Class torterioOraGeom
        Implements IOracleCustomType

        Public Property SDO_gtype As Decimal
        Public Property ElemArray As Decimal()
        Public Property OrdinatesArray As Decimal()

        Public Sub FromCustomObject(ByVal con As OracleConnection, ByVal pUdt As IntPtr) Implements IOracleCustomType.FromCustomObject
            OracleUdt.SetValue(con, pUdt, "SDO_GTYPE", SDO_gtype)
            OracleUdt.SetValue(con, pUdt, "SDO_ELEM_INFO", ElemArray)
            OracleUdt.SetValue(con, pUdt, "SDO_ORDINATES", OrdinatesArray)
        End Sub
    End Class
End Namespace
