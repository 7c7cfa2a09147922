' Stand-in for GeoMedia's Intergraph.GeoMedia.GDO interop types: a database of named tables held in memory.
' A test or the example fills it: table definitions are appended to GTableDefs, and rows are added through a
' recordset opened on the table (PClient.Connection.CreateOriginatingPipe), whose updates write to the table.
' The recordset, fields and field collection interfaces here are implemented by PClient's classes.
' OpenRecordset answers only "select max(field) from table"; no other SQL.
Imports System.Text.RegularExpressions

Namespace Intergraph.GeoMedia.GDO

    Public Interface GRecordset
        ReadOnly Property GFields As GFields
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Sub MoveFirst()
        Sub MoveNext()
        ''' <summary>Throws for an extension the recordset does not have.</summary>
        Function GetExtension(ByVal name As String) As Object
    End Interface

    ''' <summary>0-based by ordinal, or by name without regard to case; throws for a field that is not there.</summary>
    Public Interface GFields
        Default ReadOnly Property Item(ByVal index As Object) As GField
    End Interface

    Public Interface GField
        Property Name As String
        Property CoordSystemGUID As Object
        Property Value As Object
        ReadOnly Property SourceTable As String
    End Interface

    Public Class GDatabase
        Public Property Name As String = ""
        Public ReadOnly Property GTableDefs As New GTableDefs()

        ''' <summary>One row with one field holding the largest value of the field, DBNull when no row has one.</summary>
        Public Function OpenRecordset(ByVal sql As String) As GRecordset
            Dim m = Regex.Match(sql, "^\s*select\s+max\(\s*(\w+)\s*\)\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("The stand-in answers only select max(field) from table")
            Dim table = GTableDefs.Item(m.Groups(2).Value)
            Dim field = DirectCast(table.GFields(m.Groups(1).Value), PClient.GFieldClass)
            Dim max As Object = DBNull.Value
            For Each row In table.Rows
                Dim v = row(table.GFields.IndexOf(field))
                If Not IsDBNull(v) AndAlso (IsDBNull(max) OrElse Comparer.Default.Compare(v, max) > 0) Then max = v
            Next
            Dim result As New PClient.GRecordsetClass()
            result.SetFields({New PClient.GFieldClass With {.Name = "max", .Type = field.Type}})
            result.Rows.Add({max})
            result.Reopen()
            Return result
        End Function
    End Class

    Public Class GTableDefs
        Private ReadOnly m_tables As New List(Of GTableDef)

        ''' <summary>The table of that name, without regard to case; throws when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As GTableDef
            Get
                Dim table = m_tables.Find(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
                If table Is Nothing Then Throw New ArgumentException("No table " & name)
                Return table
            End Get
        End Property

        Public Sub Append(ByVal table As GTableDef)
            m_tables.Add(table)
        End Sub
    End Class

    ''' <summary>A table: its fields, and its rows of values in field order.</summary>
    Public Class GTableDef
        Public Property Name As String
        Public ReadOnly Property GFields As New PClient.GFieldsClass()
        Friend ReadOnly Rows As New List(Of Object())
    End Class

End Namespace
