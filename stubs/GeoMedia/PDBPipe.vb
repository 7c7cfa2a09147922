' Stand-in for GeoMedia's Intergraph.GeoMedia.PDBPipe interop types: pipes over the stand-in's in-memory
' recordsets (see PClient.vb), and the document's query folders. A pipe's output is filled when first read and
' again whenever it is reopened, each time reopening its input first, so a whole chain is pulled anew; the input
' is left on its row. A new output opens where its input stands, or on its first row where the input stands on none.
' The attribute filter takes a SQL WHERE fragment (System.Data); the transform pipe moves the geometry field
' as PClient's ServerTransService does; custom-data and in-memory outputs hold the rows added to them.
' The functional-attributes pipe evaluates one attribute, nested calls of CENTERPOINT, COMPRESS, FILTERAREAL,
' GEOMETRIES, EXTERIOR and HOLES over a geometry field: polygons and boundaries are areas, GEOMETRIES gives an
' output row for each member of a collection, and a row whose value comes out empty is left out.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.Topology

Namespace Intergraph.GeoMedia.PDBPipe

    ''' <summary>The stand-in's common part of a pipe: an input recordset, and an output filled from it.</summary>
    Public MustInherit Class Pipe
        Private m_output As GRecordsetClass

        Public Property InputRecordset As GRecordset

        ''' <summary>Holds the pipe as an extension under the pipe's class name, and the input's properties.</summary>
        Public ReadOnly Property OutputRecordset As GRecordset
            Get
                If m_output Is Nothing Then
                    Dim input = DirectCast(InputRecordset, GRecordsetClass)
                    m_output = New GRecordsetClass()
                    m_output.Extensions(Me.GetType().Name) = Me
                    m_output.Extensions("ExtendedPropertySet") = input.Extensions("ExtendedPropertySet")
                    m_output.Pull = Sub()
                                        Dim at = input.Position
                                        input.Reopen()
                                        input.Position = at
                                        m_output.Rows.Clear()
                                        Fill(m_output, input)
                                    End Sub
                    m_output.Reopen()
                    ' A new output stands on the first row filled from the input's current row or a later one.
                    If input.Position < input.Rows.Count Then
                        Dim head As New GRecordsetClass(), filled As New GRecordsetClass()
                        head.SetFields(input.Fields)
                        head.Rows.AddRange(input.Rows.Take(input.Position))
                        Fill(filled, head)
                        m_output.Position = filled.Rows.Count
                    End If
                End If
                Return m_output
            End Get
        End Property

        Friend MustOverride Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)

        Friend Shared Function Ordinal(ByVal rs As GRecordsetClass, ByVal fieldName As String) As Integer
            Return rs.Fields.IndexOf(DirectCast(rs.GFields(fieldName), GFieldClass))
        End Function
    End Class

    <ProgId("GeoMedia.AttributeFilterPipe")>
    Public Class AttributeFilterPipe
        Inherits Pipe
        Public Property Filter As String = ""

        Friend Overrides Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)
            output.SetFields(input.Fields)
            output.Rows.AddRange(RowFilter.Where(input.Fields, input.Rows, Filter))
        End Sub
    End Class

    ''' <summary>Moves the input geometry field into OutputCSGUID's system, or else the manager's.</summary>
    <ProgId("GeoMedia.CSSTransformPipe")>
    Public Class CSSTransformPipe
        Inherits Pipe
        Public Property CoordSystemsMgr As PCSS.CoordSystemsMgr
        Public Property InputGeometryFieldName As String
        Public Property OutputCSGUID As Object

        Friend Overrides Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)
            Dim i = Ordinal(input, InputGeometryFieldName)
            Dim target = If(OutputCSGUID Is Nothing, CoordSystemsMgr.CoordSystem, PCSS.CoordSystem.Find(OutputCSGUID))
            Dim path As New PCSS.AltCoordSystemPath(target, PCSS.CoordSystem.Find(input.Fields(i).CoordSystemGUID))
            output.SetFields(input.Fields)
            output.Fields(i).CoordSystemGUID = target.GUID
            For Each row In input.Rows
                Dim copy = DirectCast(row.Clone(), Object())
                If Not IsDBNull(copy(i)) Then
                    Dim g = GeometryStorage.FromBlob(DirectCast(copy(i), Byte()))
                    Call New ServerTransService().TransformGeometry(g, path, TransformDirectionConstants.gmtdFromServer)
                    copy(i) = GeometryStorage.ToBlob(g)
                End If
                output.Rows.Add(copy)
            Next
        End Sub
    End Class

    ''' <summary>An output with the appended fields and no rows; updatable only when OutputUpdatable is set first.</summary>
    <ProgId("GeoMedia.CustomDataPipe")>
    Public Class CustomDataPipe
        Private ReadOnly m_properties As New ExtendedPropertySetClass()
        Private m_output As GRecordsetClass

        Public ReadOnly Property GFields As New GFieldsClass()
        Public Property OutputUpdatable As Boolean

        Public Function CreateField() As GField
            Return New GFieldClass()
        End Function

        ''' <summary>"ExtendedPropertySet", shared with the output.</summary>
        Public Function GetExtension(ByVal name As String) As Object
            If name <> "ExtendedPropertySet" Then Throw New ArgumentException("The pipe has no extension " & name)
            Return m_properties
        End Function

        Public ReadOnly Property OutputRecordset As GRecordset
            Get
                If m_output Is Nothing Then
                    m_output = New GRecordsetClass With {.Updatable = OutputUpdatable}
                    m_output.SetFields(GFields.List)
                    m_output.Extensions("ExtendedPropertySet") = m_properties
                    m_output.Reopen()
                End If
                Return m_output
            End Get
        End Property
    End Class

    ''' <summary>An updatable output whose fields are added (and then set up) one by one.</summary>
    <ProgId("GeoMedia.InMemoryRecordset")>
    Public Class InMemoryRecordset
        Private ReadOnly m_output As New GRecordsetClass With {.Updatable = True}

        Public Function AddReadWriteField() As GField
            Dim field = New GFieldClass().Bind(m_output, m_output.Fields.Count)
            m_output.Fields.Add(field)
            Return field
        End Function

        Public ReadOnly Property OutputRecordset As GRecordset
            Get
                If Not m_output.IsOpen Then m_output.Reopen()
                Return m_output
            End Get
        End Property
    End Class

    <ProgId("GeoMedia.FunctionalAttribute")>
    Public Class FunctionalAttribute
        Public Property Expression As String
        Public Property FieldName As String
    End Class

    Public Class FunctionalAttributes
        Friend ReadOnly Items As New List(Of FunctionalAttribute)

        Public Sub Append(ByVal attribute As FunctionalAttribute)
            Items.Add(attribute)
        End Sub
    End Class

    ''' <summary>The input's fields and one geometry field more; it evaluates exactly one attribute.</summary>
    <ProgId("GeoMedia.FunctionalAttributesPipe")>
    Public Class FunctionalAttributesPipe
        Inherits Pipe
        Public ReadOnly Property OutputFunctionalAttributes As New FunctionalAttributes()

        Friend Overrides Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)
            If OutputFunctionalAttributes.Items.Count <> 1 Then Throw New NotSupportedException("The stand-in evaluates one functional attribute a pipe")
            Dim attribute = OutputFunctionalAttributes.Items(0)
            output.SetFields(input.Fields.Concat({New GFieldClass With {.Name = attribute.FieldName, .Type = EgFieldType.egGeometry}}))
            For Each row In input.Rows
                For Each g In Evaluate(attribute.Expression, input, row)
                    output.Rows.Add(row.Concat({GeometryStorage.ToBlob(g)}).ToArray())
                Next
            Next
        End Sub

        Private Shared Function Evaluate(ByVal expression As String, ByVal input As GRecordsetClass, ByVal row As Object()) As List(Of Object)
            Dim open = expression.IndexOf("("c)
            If open < 0 Then
                Dim blob = row(Ordinal(input, expression.Trim()))
                Return If(IsDBNull(blob), New List(Of Object), New List(Of Object) From {GeometryStorage.FromBlob(DirectCast(blob, Byte()))})
            End If
            Dim name = expression.Substring(0, open).Trim().ToUpperInvariant()
            Dim values = Evaluate(expression.Substring(open + 1, expression.LastIndexOf(")"c) - open - 1), input, row)
            If name = "GEOMETRIES" Then Return values.SelectMany(Function(g) If(TypeOf g Is GeometryCollection, Members(g), {g})).ToList()
            Return values.Select(Function(g) Apply(name, g)).Where(Function(g) g IsNot Nothing).ToList()
        End Function

        Private Shared Function Apply(ByVal name As String, ByVal g As Object) As Object
            Select Case name
                Case "FILTERAREAL"
                    Return Collect(Areas(g))
                Case "EXTERIOR"
                    Return Collect(Areas(g).Select(Function(a) If(TypeOf a Is BoundaryGeometry, a.Exterior, a)))
                Case "HOLES"
                    Return Collect(Areas(g).OfType(Of BoundaryGeometry)().SelectMany(Function(b) Members(b.Holes)))
                Case "COMPRESS"
                    Dim flat = Flatten(g).ToList()
                    Return If(flat.Count = 1, flat(0), Collect(flat))
                Case "CENTERPOINT"
                    Return Nts.CenterPoint(g)
            End Select
            Throw New NotSupportedException("The stand-in does not evaluate " & name)
        End Function

        Private Shared Function Members(ByVal collection As Object) As IEnumerable(Of Object)
            Return DirectCast(collection, IEnumerable).Cast(Of Object)()
        End Function

        Private Shared Function Flatten(ByVal g As Object) As IEnumerable(Of Object)
            Return If(TypeOf g Is GeometryCollection, Members(g).SelectMany(AddressOf Flatten), {g})
        End Function

        Private Shared Function Areas(ByVal g As Object) As IEnumerable(Of Object)
            If TypeOf g Is PolygonGeometry OrElse TypeOf g Is BoundaryGeometry Then Return {g}
            Return If(TypeOf g Is GeometryCollection, Members(g).SelectMany(AddressOf Areas), {})
        End Function

        ''' <summary>A collection of the geometries; Nothing for none.</summary>
        Private Shared Function Collect(ByVal geometries As IEnumerable(Of Object)) As Object
            Dim result As New GeometryCollection()
            For Each g In geometries
                result.Add(g)
            Next
            Return If(result.Count = 0, Nothing, result)
        End Function
    End Class

    Public Class Query
        Friend Sub New(ByVal recordset As GRecordset)
            Me.Recordset = recordset
        End Sub

        Public Property Name As String = ""
        Public ReadOnly Property Recordset As GRecordset
    End Class

    ''' <summary>1-based by number, or by name without regard to case; throws for a query that is not there.</summary>
    Public Class Queries
        Private ReadOnly m_items As New List(Of Query)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Query
            Get
                If Not TypeOf index Is String Then Return m_items(CInt(index) - 1)
                Dim found = m_items.Find(Function(q) String.Equals(q.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("No query " & CStr(index))
                Return found
            End Get
        End Property

        Public Sub Append(ByVal query As Query)
            m_items.Add(query)
        End Sub
    End Class

    Public Class QueryFolder
        Friend Sub New(ByVal ParamArray subFolders As String())
            For Each name In subFolders
                QuerySubFolders.Add(name, New QueryFolder())
            Next
        End Sub

        Public ReadOnly Property Queries As New Queries()
        Public ReadOnly Property QuerySubFolders As New QueryFolders()
    End Class

    Public Class QueryFolders
        Private ReadOnly m_folders As New Dictionary(Of String, QueryFolder)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As QueryFolder
            Get
                Return m_folders(name)
            End Get
        End Property

        Friend Sub Add(ByVal name As String, ByVal folder As QueryFolder)
            m_folders.Add(name, folder)
        End Sub
    End Class

End Namespace
