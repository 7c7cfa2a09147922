' Stand-in for GeoMedia's Intergraph.GeoMedia.PClient interop types: connections, recordsets and services that
' hold their data in memory. One recordset class implements both GDO's and PClient's GRecordset, one field class
' both GField interfaces. A recordset has a cursor (EOF/BOF, MoveFirst/MoveNext/MoveLast) and edit rules: a
' field is written only between Edit or AddNew and Update, and only on an updatable recordset. A pipe's output
' fills its rows from the pipe when opened and again on Reopen, re-pulling the pipes upstream.
' The originating pipe is its own output recordset: it reads a table of its connection's database, keeps the
' rows that pass its Filter (a SQL WHERE fragment evaluated by System.Data) and its spatial filter (intersect,
' tested by NetTopologySuite), and writes updates to the table.
' The geometry storage service writes geometries to blobs of the stand-in's own format (see PBasic.vb).
' The geometry edit service holds geometries with their styles for the map view it is bound to; it draws nothing.
' Coordinate transforms only move coordinates by the difference in false easting and northing of two systems
' that differ in nothing else; anything else raises an error: the stand-in does not reproject.
' It does not: evaluate filters on geometry fields, measure in any unit but the stored coordinates (arcs along
' their stroked chords), or know field types beyond the numbers below (others follow DAO's numbering).
Imports System.Data
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.Topology

Namespace Intergraph.GeoMedia.PClient

    Public Enum EgFieldType
        egDateType = 8
        egTimeDate = 8
        egText = 10
        egGeometryType = 32
        egGeometry = 33
    End Enum

    Public Enum FieldTypeConstants
        gdbSpatial = 32
        gdbGraphic = 33
    End Enum

    Public Enum EgCollectionType
        egPoint = 3
    End Enum

    Public Enum EgNotify
        egClosed
        egOpen
    End Enum

    ''' <summary>The same status as EgNotify, under the name the map code uses.</summary>
    Public Enum GVNotificationStatusConstants
        gvnOpen = EgNotify.egOpen
    End Enum

    Public Enum EgSearchType
        egAllFeatures
        egQuery
    End Enum

    Public Enum EgSpatialOperationType
        egSpatialOpIntersect
    End Enum

    ''' <summary>To the server: from the coordinate system manager's system to the field's (server's) system.</summary>
    Public Enum TransformDirectionConstants
        gmtdToServer
        gmtdFromServer
    End Enum

    Public Interface GRecordset
        ReadOnly Property GFields As GFields
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property RecordCount As Integer
        ''' <summary>0 when no edit is pending, 1 after Edit, 2 after AddNew.</summary>
        ReadOnly Property EditMode As Integer
        Sub MoveFirst()
        Sub MoveNext()
        Sub MoveLast()
        ''' <summary>Throws for an extension the recordset does not have.</summary>
        Function GetExtension(ByVal name As String) As Object
        Sub AddNew()
        Sub Edit()
        Sub Update()
        Sub Close()
    End Interface

    Public Interface GFields
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Object) As GField
    End Interface

    Public Interface GField
        Property Name As String
        Property Type As Short
        Property SubType As Integer
        Property CoordSystemGUID As Object
        Property Value As Object
        ReadOnly Property SourceTable As String
        Property Size As Integer
        Property DefaultValue As Object
        Property AllowZeroLength As Boolean
        ReadOnly Property SourceDatabase As String
        Function GetExtension(ByVal name As String) As Object
    End Interface

    Public Interface ExtendedPropertySet
        Function GetValue(ByVal name As String) As Object
        Sub SetValue(ByVal name As String, ByVal value As Object)
    End Interface

    Public Interface OriginatingPipe
        ReadOnly Property Connection As Connection
        Property Table As String
        Property Filter As String
        Property GeometryFieldName As String
        ''' <summary>A geometry blob, in the geometry field's coordinate system; Nothing for none.</summary>
        Property SpatialFilter As Object
        Property SpatialOperator As EgSpatialOperationType
        ReadOnly Property OutputRecordset As GRecordset
    End Interface

    ''' <summary>Named properties, names without regard to case; GetValue throws for one never set.</summary>
    Public Class ExtendedPropertySetClass
        Implements ExtendedPropertySet, ExtendedPSLib.ExtendedPropertySet
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetValue(ByVal name As String) As Object Implements ExtendedPropertySet.GetValue, ExtendedPSLib.ExtendedPropertySet.GetValue
            Dim value As Object = Nothing
            If Not m_values.TryGetValue(name, value) Then Throw New ArgumentException("No property " & name)
            Return value
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object) Implements ExtendedPropertySet.SetValue
            m_values(name) = value
        End Sub
    End Class

    ''' <summary>A field's definition; in a recordset, also its value in the current row.</summary>
    Public Class GFieldClass
        Implements GField, GDO.GField
        Friend Owner As GRecordsetClass
        Friend Ordinal As Integer
        Private m_properties As New ExtendedPropertySetClass()

        Public Property Name As String Implements GDO.GField.Name, GField.Name
        Public Property Type As Short Implements GField.Type
        Public Property SubType As Integer Implements GField.SubType
        ''' <summary>The GUID of the field's coordinate system (see PCSS.CoordSystem); DBNull for none.</summary>
        Public Property CoordSystemGUID As Object = DBNull.Value Implements GDO.GField.CoordSystemGUID, GField.CoordSystemGUID
        Public Property Size As Integer Implements GField.Size
        Public Property DefaultValue As Object = DBNull.Value Implements GField.DefaultValue
        Public Property AllowZeroLength As Boolean Implements GField.AllowZeroLength
        Public Property SourceTable As String = "" Implements GDO.GField.SourceTable, GField.SourceTable
        ''' <summary>Plain: the stand-in's fields name no database.</summary>
        Public ReadOnly Property SourceDatabase As String = "" Implements GField.SourceDatabase

        Public Property Value As Object Implements GDO.GField.Value, GField.Value
            Get
                If Owner Is Nothing Then Throw New InvalidOperationException("The field is in no recordset")
                Return Owner.ReadValue(Ordinal)
            End Get
            Set(ByVal value As Object)
                If Owner Is Nothing Then Throw New InvalidOperationException("The field is in no recordset")
                Owner.WriteValue(Ordinal, If(value, DBNull.Value))
            End Set
        End Property

        ''' <summary>
        ''' "ExtendedPropertySet" (shared by every recordset opened on the field's table), or "CoordSystem": a
        ''' recordset on one row, the field's coordinate system in the row format of PCSS.CoordSystem.
        ''' </summary>
        Public Function GetExtension(ByVal name As String) As Object Implements GField.GetExtension
            Select Case name
                Case "ExtendedPropertySet"
                    Return m_properties
                Case "CoordSystem"
                    Dim row = PCSS.CoordSystem.Find(CoordSystemGUID).TableRow()
                    Dim rs As New GRecordsetClass()
                    rs.SetFields(row.Select(Function(v, i) New GFieldClass With {.Name = "Column" & i}))
                    rs.Rows.Add(row)
                    rs.Reopen()
                    Return rs
            End Select
            Throw New ArgumentException("The field has no extension " & name)
        End Function

        ''' <summary>A copy of the definition, bound to a recordset at that ordinal.</summary>
        Friend Function Bind(ByVal owner As GRecordsetClass, ByVal ordinal As Integer) As GFieldClass
            Dim copy = DirectCast(MemberwiseClone(), GFieldClass)
            copy.Owner = owner
            copy.Ordinal = ordinal
            Return copy
        End Function
    End Class

    Public Class GFieldsClass
        Implements GFields, GDO.GFields
        Friend ReadOnly List As List(Of GFieldClass)

        Public Sub New()
            List = New List(Of GFieldClass)
        End Sub

        Friend Sub New(ByVal list As List(Of GFieldClass))
            Me.List = list
        End Sub

        Public ReadOnly Property Count As Integer Implements GFields.Count
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As GField Implements GFields.Item
            Get
                If TypeOf index Is String Then
                    Dim field = List.Find(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If field Is Nothing Then Throw New ArgumentException("No field " & CStr(index))
                    Return field
                End If
                Return List(CInt(index))
            End Get
        End Property

        Private ReadOnly Property GdoItem(ByVal index As Object) As GDO.GField Implements GDO.GFields.Item
            Get
                Return Item(index)
            End Get
        End Property

        Public Sub Append(ByVal field As GField)
            List.Add(DirectCast(field, GFieldClass))
        End Sub

        Friend Function IndexOf(ByVal field As GFieldClass) As Integer
            Return List.IndexOf(field)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The one recordset class. Rows are arrays of values in field order. A pipe's output gets Pull, which fills
    ''' the fields and rows anew each time the recordset is opened; without it the rows stay as added.
    ''' </summary>
    Public Class GRecordsetClass
        Implements GRecordset, GDO.GRecordset
        Friend ReadOnly Fields As New List(Of GFieldClass)
        Friend ReadOnly Rows As New List(Of Object())
        Friend ReadOnly Extensions As New Dictionary(Of String, Object)
        Friend Pull As Action
        Friend Updatable As Boolean
        ''' <summary>The table's rows, where added rows go too; Nothing for a recordset on no table.</summary>
        Friend Store As List(Of Object())
        Private m_open As Boolean
        ''' <summary>The row the cursor stands on; Rows.Count or more at EOF.</summary>
        Friend Property Position As Integer
        Private m_buffer As Object()
        Private m_editMode As Integer
        Private m_query As PDBPipe.Query

        Friend Sub New()
            Extensions("ExtendedPropertySet") = New ExtendedPropertySetClass()
            Extensions("Notification") = New Notification(Me)
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return m_open
            End Get
        End Property

        Friend Sub SetFields(ByVal definitions As IEnumerable(Of GFieldClass))
            Dim copies = definitions.Select(Function(f, i) f.Bind(Me, i)).ToList()
            Fields.Clear()
            Fields.AddRange(copies)
        End Sub

        ''' <summary>Opens the recordset on its first row, filling it anew from its pipe if it has one.</summary>
        Friend Sub Reopen()
            m_open = False
            Pull?.Invoke()
            Position = 0
            m_editMode = 0
            m_open = True
        End Sub

        Private Sub CheckOpen()
            If Not m_open Then Throw New InvalidOperationException("The recordset is closed")
        End Sub

        Friend Function ReadValue(ByVal ordinal As Integer) As Object
            CheckOpen()
            If m_editMode <> 0 Then Return m_buffer(ordinal)
            If EOF Then Throw New InvalidOperationException("No current row")
            Return Rows(Position)(ordinal)
        End Function

        Friend Sub WriteValue(ByVal ordinal As Integer, ByVal value As Object)
            CheckOpen()
            If m_editMode = 0 Then Throw New InvalidOperationException("Call Edit or AddNew before writing a field")
            m_buffer(ordinal) = value
        End Sub

        Public ReadOnly Property GFields As GFields Implements GRecordset.GFields
            Get
                Return New GFieldsClass(Fields)
            End Get
        End Property

        Private ReadOnly Property GdoFields As GDO.GFields Implements GDO.GRecordset.GFields
            Get
                Return GFields
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements GDO.GRecordset.EOF, GRecordset.EOF
            Get
                CheckOpen()
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements GDO.GRecordset.BOF, GRecordset.BOF
            Get
                CheckOpen()
                Return Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer Implements GRecordset.RecordCount
            Get
                CheckOpen()
                Return Rows.Count
            End Get
        End Property

        Public ReadOnly Property EditMode As Integer Implements GRecordset.EditMode
            Get
                Return m_editMode
            End Get
        End Property

        ''' <summary>
        ''' "ExtendedPropertySet", "Notification", "Name" (a query on the recordset) and, on a pipe's output, the
        ''' pipe under its class name. Throws for any other.
        ''' </summary>
        Public Function GetExtension(ByVal name As String) As Object Implements GDO.GRecordset.GetExtension, GRecordset.GetExtension
            If name = "Name" Then
                If m_query Is Nothing Then m_query = New PDBPipe.Query(Me)
                Return m_query
            End If
            If Not Extensions.ContainsKey(name) Then Throw New ArgumentException("The recordset has no extension " & name)
            Return Extensions(name)
        End Function

        Public Sub MoveFirst() Implements GDO.GRecordset.MoveFirst, GRecordset.MoveFirst
            CheckOpen()
            m_editMode = 0
            Position = 0
        End Sub

        Public Sub MoveLast() Implements GRecordset.MoveLast
            CheckOpen()
            m_editMode = 0
            Position = Math.Max(0, Rows.Count - 1)
        End Sub

        Public Sub MoveNext() Implements GDO.GRecordset.MoveNext, GRecordset.MoveNext
            CheckOpen()
            m_editMode = 0
            If Position < Rows.Count Then Position += 1
        End Sub

        Public Sub AddNew() Implements GRecordset.AddNew
            CheckOpen()
            If Not Updatable Then Throw New InvalidOperationException("The recordset is not updatable")
            m_buffer = Fields.Select(Function(f) f.DefaultValue).ToArray()
            m_editMode = 2
        End Sub

        Public Sub Edit() Implements GRecordset.Edit
            CheckOpen()
            If Not Updatable Then Throw New InvalidOperationException("The recordset is not updatable")
            If EOF Then Throw New InvalidOperationException("No current row")
            m_buffer = DirectCast(Rows(Position).Clone(), Object())
            m_editMode = 1
        End Sub

        ''' <summary>Stores the pending row; a new row is added at the end and becomes the current row.</summary>
        Public Sub Update() Implements GRecordset.Update
            CheckOpen()
            If m_editMode = 0 Then Throw New InvalidOperationException("No edit to update")
            If m_editMode = 2 Then
                Rows.Add(m_buffer)
                Store?.Add(m_buffer)
                Position = Rows.Count - 1
            Else
                m_buffer.CopyTo(Rows(Position), 0)
            End If
            m_editMode = 0
        End Sub

        Public Sub Close() Implements GRecordset.Close
            m_open = False
        End Sub

        ''' <summary>The current row's number; setting it moves to that row.</summary>
        Public Property Bookmark As Object
            Get
                CheckOpen()
                Return Position
            End Get
            Set(ByVal value As Object)
                CheckOpen()
                If CInt(value) < 0 OrElse CInt(value) >= Rows.Count Then Throw New ArgumentException("No row " & CStr(value))
                m_editMode = 0
                Position = CInt(value)
            End Set
        End Property
    End Class

    ''' <summary>The originating pipe, which is also its output recordset.</summary>
    Public Class OriginatingPipeClass
        Inherits GRecordsetClass
        Implements OriginatingPipe

        Friend Sub New(ByVal connection As Connection)
            Me.Connection = connection
            Extensions("OriginatingPipe") = Me
            Pull = AddressOf ReadTable
        End Sub

        Public ReadOnly Property Connection As Connection Implements OriginatingPipe.Connection
        Public Property Table As String Implements OriginatingPipe.Table
        Public Property Filter As String = "" Implements OriginatingPipe.Filter
        Public Property GeometryFieldName As String = "" Implements OriginatingPipe.GeometryFieldName
        Public Property SpatialFilter As Object Implements OriginatingPipe.SpatialFilter
        Public Property SpatialOperator As EgSpatialOperationType Implements OriginatingPipe.SpatialOperator

        ''' <summary>Opens the pipe on its table the first time it is read.</summary>
        Public ReadOnly Property OutputRecordset As GRecordset Implements OriginatingPipe.OutputRecordset
            Get
                If Not IsOpen Then Reopen()
                Return Me
            End Get
        End Property

        Private Sub ReadTable()
            Dim td = Connection.Database.GTableDefs.Item(Table)
            SetFields(td.GFields.List)
            For Each f In Fields
                f.SourceTable = td.Name
            Next
            DirectCast(GetExtension("ExtendedPropertySet"), ExtendedPropertySet).SetValue("Name", td.Name)
            Rows.Clear()
            Rows.AddRange(RowFilter.Where(Fields, td.Rows, Filter))
            If SpatialFilter IsNot Nothing Then
                Dim area = Nts.ToNts(PBasic.GeometryStorage.FromBlob(DirectCast(SpatialFilter, Byte())))
                Dim field = If(GeometryFieldName = "", Fields.First(Function(f) f.Type = 32 OrElse f.Type = 33), GFields(GeometryFieldName))
                Dim i = Fields.IndexOf(DirectCast(field, GFieldClass))
                Rows.RemoveAll(Function(r) IsDBNull(r(i)) OrElse Not area.Intersects(Nts.ToNts(PBasic.GeometryStorage.FromBlob(DirectCast(r(i), Byte())))))
            End If
            Updatable = True
            Store = td.Rows
        End Sub
    End Class

    ''' <summary>SQL WHERE fragments over rows, evaluated by System.Data.</summary>
    Friend Module RowFilter
        ''' <summary>The rows that pass the filter, in order; every row for an empty filter.</summary>
        Friend Function Where(ByVal fields As List(Of GFieldClass), ByVal rows As List(Of Object()), ByVal filter As String) As List(Of Object())
            If String.IsNullOrEmpty(filter) Then Return rows.ToList()
            Using table As New DataTable()
                For Each f In fields
                    table.Columns.Add(f.Name, ColumnType(f.Type))
                Next
                For Each r In rows
                    table.Rows.Add(r)
                Next
                Return table.Select(filter).Select(Function(dr) table.Rows.IndexOf(dr)).OrderBy(Function(i) i).Select(Function(i) rows(i)).ToList()
            End Using
        End Function

        Private Function ColumnType(ByVal fieldType As Short) As Type
            Select Case fieldType
                Case 1 : Return GetType(Boolean)
                Case 2, 3, 4 : Return GetType(Long)
                Case 5 : Return GetType(Decimal)
                Case 6, 7 : Return GetType(Double)
                Case 8 : Return GetType(Date)
                Case 10, 12 : Return GetType(String)
            End Select
            Return GetType(Object)
        End Function
    End Module

    Public Class Connection
        Public Property Name As String
        Public ReadOnly Property Database As New GDO.GDatabase()
        ''' <summary>The connection's spatial filter; Nothing for none.</summary>
        Public Property SpatialFilter As SpatialFilter

        Public Sub CreateOriginatingPipe(ByRef pipe As OriginatingPipe)
            pipe = New OriginatingPipeClass(Me)
        End Sub
    End Class

    Public Class Connections
        Inherits PBasic.OneBasedList(Of Connection)
    End Class

    Public Class SpatialFilter
        ''' <summary>In the coordinate system manager's system.</summary>
        Public Property Geometry As Object
        Public Property [Operator] As EgSpatialOperationType
    End Class

    ''' <summary>Tells whether a recordset is open, and reopens it (re-pulling its pipes).</summary>
    Public Class Notification
        Private ReadOnly m_recordset As GRecordsetClass

        Friend Sub New(ByVal recordset As GRecordsetClass)
            m_recordset = recordset
        End Sub

        Public ReadOnly Property Status As EgNotify
            Get
                Return If(m_recordset.IsOpen, EgNotify.egOpen, EgNotify.egClosed)
            End Get
        End Property

        Public Sub Reopen()
            m_recordset.Reopen()
        End Sub

        ''' <summary>Nothing listens in the stand-in.</summary>
        Public Sub BroadcastMembershipChange()
        End Sub
    End Class

    ''' <summary>
    ''' The geometries appended with their styles, in order, drawn on the map view it is bound to (the view lists it).
    ''' RemoveGeometry takes a 1-based index or the geometry itself (its first appearance).
    ''' </summary>
    <ProgId("GeoMedia.GeometryEditService")>
    Public Class GeometryEditService
        Private ReadOnly m_geometries As New List(Of Object)
        Private ReadOnly m_styles As New List(Of Object)
        Private m_mapView As Object

        Public Function GeometryCount() As Integer
            Return m_geometries.Count
        End Function

        Public Function GetGeometry(ByVal index As Integer) As Object
            Return m_geometries(index - 1)
        End Function

        Public Sub AppendGeometry(ByVal geometry As Object, Optional ByVal style As Object = Nothing)
            m_geometries.Add(geometry)
            m_styles.Add(style)
        End Sub

        Public Function GetGeometryStyle(ByVal index As Integer) As Object
            Return m_styles(index - 1)
        End Function

        Public Sub RemoveGeometry(ByVal indexOrGeometry As Object)
            Dim i = If(TypeOf indexOrGeometry Is IConvertible, CInt(indexOrGeometry) - 1, m_geometries.IndexOf(indexOrGeometry))
            If i < 0 OrElse i >= m_geometries.Count Then Throw New ArgumentException("The service holds no such geometry")
            m_geometries.RemoveAt(i)
            m_styles.RemoveAt(i)
        End Sub

        Public Sub RemoveAllGeometries()
            m_geometries.Clear()
            m_styles.Clear()
        End Sub

        Public Property MapView As Object
            Get
                Return m_mapView
            End Get
            Set(ByVal value As Object)
                TryCast(m_mapView, MapviewLib.GMMapView)?.GeometryEditServices.Remove(Me)
                m_mapView = value
                TryCast(value, MapviewLib.GMMapView)?.GeometryEditServices.Add(Me)
            End Set
        End Property
    End Class

    <ProgId("GeoMedia.GeometryStorageService")>
    Public Class GeometryStorageService
        Public Sub GeometryToStorage(ByVal geometry As Object, ByRef storage As Object)
            storage = PBasic.GeometryStorage.ToBlob(geometry)
        End Sub

        ''' <summary>A new geometry read from the blob; Nothing for no blob.</summary>
        Public Sub StorageToGeometry(ByVal storage As Object, ByRef geometry As Object)
            geometry = If(storage Is Nothing, Nothing, PBasic.GeometryStorage.FromBlob(DirectCast(storage, Byte())))
        End Sub

        ''' <summary>A new geometry read from the field's value; Nothing for DBNull.</summary>
        Public Sub GetGeometry(ByVal field As GDO.GField, ByRef geometry As Object)
            StorageToGeometry(If(IsDBNull(field.Value), Nothing, field.Value), geometry)
        End Sub
    End Class

    <ProgId("GeoMedia.ServerTransService")>
    Public Class ServerTransService
        Public Sub CreateCSFromGeometryField(ByVal field As GDO.GField, ByRef coordSystem As PCSS.CoordSystem)
            coordSystem = PCSS.CoordSystem.Find(field.CoordSystemGUID)
        End Sub

        Public Sub CreateSimpleTransFromCSMtoGeometryField(ByVal manager As PCSS.CoordSystemsMgr, ByVal field As GDO.GField, ByRef path As PCSS.AltCoordSystemPath)
            path = New PCSS.AltCoordSystemPath(manager.CoordSystem, PCSS.CoordSystem.Find(field.CoordSystemGUID))
        End Sub

        ''' <summary>The database is not read: systems are found by GUID.</summary>
        Public Sub CreateSimpleTransFromCSMtoServer(ByVal manager As PCSS.CoordSystemsMgr, ByVal guid As Object, ByVal database As GDO.GDatabase, ByRef path As PCSS.AltCoordSystemPath)
            path = New PCSS.AltCoordSystemPath(manager.CoordSystem, PCSS.CoordSystem.Find(guid))
        End Sub

        ''' <summary>Moves the geometry's own points, in place.</summary>
        Public Sub TransformGeometry(ByRef geometry As Object, ByVal path As PCSS.AltCoordSystemPath, ByVal direction As TransformDirectionConstants)
            Dim dx, dy As Double
            path.Offset(dx, dy)
            Dim sign = If(direction = TransformDirectionConstants.gmtdToServer, 1, -1)
            For Each p In PBasic.StoredPoints(geometry)
                p.X += sign * dx
                p.Y += sign * dy
            Next
        End Sub
    End Class

    ''' <summary>Measures in the geometry's stored coordinates; the reference space and system are only held.</summary>
    <ProgId("GeoMedia.MeasurementService")>
    Public Class MeasurementService
        Public Property Geometry As Object
        Public Property ReferenceSpace As PCSS.CSSReferenceSpaceConstants
        Public Property CoordSystem As PCSS.CoordSystem

        Public ReadOnly Property Length As Double
            Get
                Return Nts.ToNts(Geometry).Length
            End Get
        End Property

        ''' <summary>Round the outside and every hole.</summary>
        Public ReadOnly Property Perimeter As Double
            Get
                Return Nts.ToNts(Geometry).Length
            End Get
        End Property

        Public ReadOnly Property Area As Double
            Get
                Return Nts.ToNts(Geometry).Area
            End Get
        End Property
    End Class

End Namespace
