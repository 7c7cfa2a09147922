Option Explicit On
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

Partial Public Module modRecordset

    '=================================================================================
    'Desc: Get a geometry field from a table definition.
    'Inputs:
    '   objConn: Connection holding the table.
    '   strTableName: Table (feature class) name.
    '   strFieldName: Geometry field name. When empty, the first geometry field
    '      of the table is taken and its name is returned here.
    'Returns: Geometry field (GField) with its coordinate system,
    '   Nothing when the table has no geometry field or on error.
    '=================================================================================
    Public Function GetGeometryFieldFromTable(ByVal objConn As Connection, _
                                              ByVal strTableName As String, _
                                              ByRef strFieldName As String) As GField
        Dim objFields As GFields = Nothing
        Dim objField As GField = Nothing
        GetGeometryFieldFromTable = Nothing
        Try
            objFields = objConn.Database.GTableDefs.Item(strTableName).GFields
            If strFieldName <> "" Then
                GetGeometryFieldFromTable = objFields.Item(strFieldName)
            Else
                ' Only the first geometry field is taken, as in GetGeometryFieldNameFromRS.
                For Each objField In objFields
                    If (objField.Type = EgFieldType.egGeometry) Or (objField.Type = EgFieldType.egGeometryType) Then
                        strFieldName = objField.Name
                        GetGeometryFieldFromTable = objField
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, , "modRecordset.GetGeometryFieldFromTable")
        Finally
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    '=================================================================================
    'Desc: Get the name of the geometry field of a table.
    'Inputs:
    '   objConn: Connection holding the table.
    '   strTableName: Table (feature class) name.
    'Returns: Name of the first geometry field, "" when there is none.
    '=================================================================================
    Public Function GetGeometryFieldNameFromTable(ByVal objConn As Connection, _
                                                  ByVal strTableName As String) As String
        Dim sFieldName As String = ""
        Dim objField As GField = GetGeometryFieldFromTable(objConn, strTableName, sFieldName)
        NOReleaseComObject(objField)
        objField = Nothing
        GetGeometryFieldNameFromTable = sFieldName
    End Function

End Module
