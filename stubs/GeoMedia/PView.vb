' Stand-in for GeoMedia's Intergraph.GeoMedia.PView interop types (the host's view objects): the legend, styles,
' symbols, located objects and the snap service. Legend and styles are plain state holders; locating and
' snapping compute real results from the stand-in's geometries (distances handed on to NetTopologySuite).
' The legend keeps a list of its layers (LegendEntries, 1-based, no groups) and a tree (GroupEntries, 1-based:
' layers and groups at the top, layers inside groups): a layer appended to LegendEntries at an index goes to the
' top of the tree at the same index (or its end), removed from LegendEntries it leaves the tree too; the tree's
' own Remove leaves the layer list alone. An entry appended without a name gets one from the legend.
' A style has the properties of its kind (names without regard to case; StyleProperties and StyleDefinitions are
' 0-based, as the code reads an area style: child 0 holds the boundary, a line style, child 1 the fill); a name
' the kind lacks throws. A symbol file is the stand-in's own format: a text file with one symbol name a line.
' Locate finds the rows of the locatable layers whose geometry lies within PixelTolerance pixels of the locate
' geometry (through the view's window-to-world mapping): they replace what the collection held, up to
' MaxNumOfObjects (0 or less: no cap), in legend and row order.
' Snap types (bits): 1 a vertex, 2 the nearest point on an edge (an area's boundary); vertices win; arcs count
' by their stroked points.
' It does not: draw, load data, hold symbol graphics, snap to anything else, or give a snapped edge point a Z.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.Topology
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Distance

Namespace Intergraph.GeoMedia.PView

    Public Enum StyleUnitTypeConstants
        gmStyleUnitTypeUnconstrained = 1
    End Enum

    Public Enum GMLegendEntryDisplayModeConstants
        gmlmScale = 2
    End Enum

    Public Enum ePVLayerDisplayMode
        PVLayer_TurnedOff = 0
        PVLayer_TurnedOn = 1
    End Enum

    Public Enum GMLegendEntryLoadStatusConstants
        gmlssReady = 1
        gmlssReadyErrors = 2
    End Enum

    Public Enum LegendEntryPurposeConstants
        gmgpLegendGroup = 1
    End Enum

    Public Enum LegendEntriesAccessConstants
        AccessNameKey = 1
    End Enum

    Public Enum EnableSnapTypeConstants
        gmssAllSnaps = 1023
    End Enum

#Region "Legend"

    Public Class Legend
        Public ReadOnly Property GroupEntries As New LegendEntries(Nothing)
        Public ReadOnly Property LegendEntries As LegendEntries

        Public Sub New()
            LegendEntries = New LegendEntries(GroupEntries)
        End Sub
    End Class

    Public Class LegendEntries
        Inherits PBasic.OneBasedList(Of LegendEntry)
        Private Shared s_named As Integer
        ''' <summary>For the legend's list of layers: the legend's tree, which follows it.</summary>
        Private ReadOnly m_tree As LegendEntries

        Friend Sub New(ByVal tree As LegendEntries)
            m_tree = tree
        End Sub

        Public Property AccessMode As LegendEntriesAccessConstants

        ''' <summary>At the end, or so that the entry becomes item index.</summary>
        Public Sub Append(ByVal entry As LegendEntry, Optional ByVal index As Integer = 0)
            If entry.Name = "" Then
                s_named += 1
                entry.Name = "LegendEntry" & s_named
            End If
            Dim at = If(index < 1, Items.Count, index - 1)
            Items.Insert(at, entry)
            m_tree?.Items.Insert(Math.Min(at, m_tree.Count), entry)
        End Sub

        Public Sub Remove(ByVal index As Integer)
            Dim entry = Items(index - 1)
            Items.RemoveAt(index - 1)
            m_tree?.Drop(entry)
        End Sub

        Private Sub Drop(ByVal entry As LegendEntry)
            Items.Remove(entry)
            For Each e In Items
                e.GroupEntries.Drop(entry)
            Next
        End Sub

        ''' <summary>Over a copy, so that entries can be removed meanwhile.</summary>
        Public Overrides Function GetEnumerator() As IEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    <ProgId("GeoMedia.LegendEntry")>
    Public Class LegendEntry
        Public Property Name As String = ""
        Public Property InputRecordset As PClient.GRecordset
        Public Property GeometryFieldName As String = ""
        Public Property Style As StyleDefinition
        Public ReadOnly Property PropertySet As New GeoMedia.GMProperties()
        Public ReadOnly Property GroupEntries As New LegendEntries(Nothing)
        Public Property Purpose As LegendEntryPurposeConstants
        ''' <summary>Written with ePVLayerDisplayMode and GMLegendEntryDisplayModeConstants alike.</summary>
        Public Property DisplayMode As Integer = ePVLayerDisplayMode.PVLayer_TurnedOn
        Public Property Locatable As Boolean = True
        Public ReadOnly Property Status As GMLegendEntryLoadStatusConstants
        Public ReadOnly Property DisplayScaleRange As Double()

        Public Sub SetDisplayScaleRange(ByVal minScale As Double, ByVal maxScale As Double)
            _DisplayScaleRange = {minScale, maxScale}
        End Sub

        ''' <summary>Ready when the input recordset is open, ready with errors otherwise.</summary>
        Public Sub LoadData()
            Dim rs = TryCast(InputRecordset, PClient.GRecordsetClass)
            _Status = If(rs IsNot Nothing AndAlso rs.IsOpen, GMLegendEntryLoadStatusConstants.gmlssReady, GMLegendEntryLoadStatusConstants.gmlssReadyErrors)
        End Sub

        ''' <summary>An unnamed entry with the same recordset, style, settings and (copied) properties.</summary>
        Public Function Copy() As LegendEntry
            Dim result As New LegendEntry With {.InputRecordset = InputRecordset, .GeometryFieldName = GeometryFieldName, .Style = Style,
                                                .Purpose = Purpose, .DisplayMode = DisplayMode, .Locatable = Locatable}
            For i = 1 To PropertySet.Count
                result.PropertySet.Append(New GeoMedia.GMProperty With {.Name = PropertySet(i).Name, .Value = PropertySet(i).Value})
            Next
            Return result
        End Function
    End Class

#End Region

#Region "Styles"

    Public Interface StyleService
        Sub GetStyle(ByVal name As String, ByRef style As StyleDefinition)
    End Interface

    <ProgId("GeoMedia.StyleService")>
    Public Class StyleServiceClass
        Implements StyleService

        ''' <summary>A new style of a kind named below; throws for any other name.</summary>
        Public Sub GetStyle(ByVal name As String, ByRef style As StyleDefinition) Implements StyleService.GetStyle
            style = New StyleDefinition(name)
        End Sub
    End Class

    Public Class StyleDefinition
        Public Property Name As String = ""
        Public ReadOnly Property StyleProperties As New StyleProperties()
        Public ReadOnly Property StyleDefinitions As New StyleDefinitions()
        Private ReadOnly m_kind As String

        Friend Sub New(ByVal kind As String)
            m_kind = kind
            Dim names As String()
            Select Case kind.ToUpperInvariant()
                Case "SIMPLE LINE STYLE"
                    names = {"UnitType", "Color", "Width", "SequenceType", "Translucency", "StartCap", "EndCap"}
                Case "AREA STYLE"
                    names = {"UnitType"}
                    StyleDefinitions.Items.Add(New StyleDefinition("Boundary"))
                    StyleDefinitions.Items.Add(New StyleDefinition("Fill"))
                Case "BOUNDARY"
                    names = {}
                    StyleDefinitions.Items.Add(New StyleDefinition("Simple Line Style"))
                Case "FILL"
                    names = {}
                    StyleDefinitions.Items.Add(New StyleDefinition("Solid Fill"))
                Case "SOLID FILL"
                    names = {"Color", "Translucency"}
                Case "SYMBOL STYLE"
                    names = {"UnitType", "Size", "OverrideColor", "Source", "SymbolRendererName", "Rotation"}
                Case "HANDLE STYLE"
                    names = {"UnitType", "Size", "OverrideColor", "Translucency", "Source"}
                Case "TEXT STYLE"
                    names = {"UnitType", "Color", "FontName", "FontSize"}
                Case "COMPOUND STYLE"
                    names = {}
                Case Else
                    Throw New ArgumentException("No style kind " & kind)
            End Select
            StyleProperties.Items.AddRange(names.Select(Function(n) New StyleProperty(n)))
        End Sub

        ''' <summary>A style of the same kind with the same values, its children copied too.</summary>
        Public Function Copy() As StyleDefinition
            Dim result As New StyleDefinition(m_kind) With {.Name = Name}
            For i = 0 To StyleProperties.Items.Count - 1
                result.StyleProperties(i).Value = StyleProperties(i).Value
            Next
            result.StyleDefinitions.Items.Clear()
            result.StyleDefinitions.Items.AddRange(StyleDefinitions.Items.Select(Function(s) s.Copy()))
            Return result
        End Function
    End Class

    Public Class StyleDefinitions
        Friend ReadOnly Items As New List(Of StyleDefinition)

        Default Public ReadOnly Property Item(ByVal index As Integer) As StyleDefinition
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class StyleProperties
        Friend ReadOnly Items As New List(Of StyleProperty)

        ''' <summary>By name, or by 0-based index; throws for one the style lacks.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As StyleProperty
            Get
                If Not TypeOf index Is String Then Return Items(CInt(index))
                Dim found = Items.Find(Function(p) String.Equals(p.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("The style has no property " & CStr(index))
                Return found
            End Get
        End Property
    End Class

    Public Class StyleProperty
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property Value As Object
        Public Property Expression As String = ""
    End Class

    ''' <summary>A line style, with the properties of a "Simple Line Style" and the older named ones.</summary>
    <ProgId("GeoMedia.LinearStyle")>
    Public Class LinearStyle
        Inherits StyleDefinition

        Public Sub New()
            MyBase.New("Simple Line Style")
        End Sub

        Public Property BackColor As Integer
        Public Property BackStyle As Short
        Public Property BackWidth As Double
        Public Property Color As Integer
        Public Property ForeColor As Integer
        Public Property ForeStyle As Short
        Public Property ForeWidth As Double
        Public Property LineStyle As Short
        Public Property Mode As Short
        Public Property StyleUnits As Short
        Public Property Width As Double
    End Class

    <ProgId("GeoMedia.HandleStyle")>
    Public Class HandleStyle
        Inherits StyleDefinition

        Public Sub New()
            MyBase.New("Handle Style")
        End Sub
    End Class

    <ProgId("GeoMedia.AreaStyle")>
    Public Class AreaStyle
        Public Property StyleUnits As Integer
        Public Property BackColor As Integer
        Public Property BoundaryOn As Boolean
        Public Property FillMode As Short
        Public Property FillType As Short
        Public Property ForeColor As Integer
        Public Property HatchSpacing As Double
        Public Property HatchWidth As Double
        Public ReadOnly Property Boundary As New LinearStyle()
    End Class

    Public Class StyleFolder
        Public ReadOnly Property Styles As New Styles()
    End Class

    Public Class Styles
        Inherits PBasic.OneBasedList(Of StyleDefinition)
    End Class

#End Region

#Region "Symbols"

    Public Interface SymbolFileProperties
        WriteOnly Property Source As String
        ReadOnly Property SymbolNames As String()
    End Interface

    <ProgId("GeoMedia.FSMSymbolRenderer")>
    Public Class FSMSymbolRenderer
        Implements SymbolFileProperties
        Private m_source As String

        Public WriteOnly Property Source As String Implements SymbolFileProperties.Source
            Set(ByVal value As String)
                m_source = value
            End Set
        End Property

        Public ReadOnly Property SymbolNames As String() Implements SymbolFileProperties.SymbolNames
            Get
                Return SymbolFile.Names(m_source)
            End Get
        End Property
    End Class

    <ProgId("GeoMedia.SymbolFileService")>
    Public Class SymbolFileService
        Public Property FileName As String

        Public ReadOnly Property SymbolNames As SymbolNames
            Get
                Return New SymbolNames(SymbolFile.Names(FileName))
            End Get
        End Property

        ''' <summary>Throws for a name the file lacks.</summary>
        Public Function GetSymbol(ByVal name As String) As Symbol
            If Not SymbolFile.Names(FileName).Contains(name) Then Throw New ArgumentException("No symbol " & name)
            Return New Symbol With {.Name = name}
        End Function
    End Class

    Public Class SymbolNames
        Inherits PBasic.OneBasedList(Of String)

        Friend Sub New(ByVal names As String())
            Items.AddRange(names)
        End Sub
    End Class

    Public Class Symbol
        Public Property Name As String
    End Class

    Friend Module SymbolFile
        ''' <summary>The file's non-blank lines; a COMException for a file that is not there.</summary>
        Friend Function Names(ByVal path As String) As String()
            If Not File.Exists(path) Then Throw New COMException("No symbol file " & path)
            Return File.ReadAllLines(path).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToArray()
        End Function
    End Module

#End Region

#Region "Locating and snapping"

    ''' <summary>Items are LocatedObjects.</summary>
    <ProgId("GeoMedia.LocatedObjectsCollection")>
    Public Class LocatedObjectsCollection
        Inherits PBasic.OneBasedList(Of Object)
        Public Property MaxNumOfObjects As Integer

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    ''' <summary>A located row: its recordset and bookmark (see PClient's GRecordsetClass.Bookmark).</summary>
    Public Class LocatedObject
        Public ReadOnly Property Recordset As PClient.GRecordset
        Public ReadOnly Property Bookmark As Object
        Friend ReadOnly GeometryFieldName As String

        Friend Sub New(ByVal recordset As PClient.GRecordset, ByVal bookmark As Object, ByVal geometryFieldName As String)
            Me.Recordset = recordset
            Me.Bookmark = bookmark
            Me.GeometryFieldName = geometryFieldName
        End Sub

        ''' <summary>The geometry in the recordset's current row.</summary>
        Friend Function CurrentGeometry() As Object
            Return PBasic.GeometryStorage.FromBlob(DirectCast(Recordset.GFields(GeometryFieldName).Value, Byte()))
        End Function
    End Class

    Friend Module Locator
        ''' <summary>World units across the given number of pixels of the view.</summary>
        Friend Function WorldDistance(ByVal view As MapviewLib.GMMapView, ByVal pixels As Integer) As Double
            Dim x0, x1, y, z As Double
            view.WindowToWorld(0, 0, x0, y, z)
            view.WindowToWorld(pixels, 0, x1, y, z)
            Return Math.Abs(x1 - x0)
        End Function

        Friend Sub Locate(ByVal geometry As Object, ByVal view As MapviewLib.GMMapView, ByVal pixels As Integer, ByVal located As LocatedObjectsCollection)
            Dim target = Nts.ToNts(geometry)
            Dim tolerance = WorldDistance(view, pixels)
            located.Clear()
            For Each entry As LegendEntry In view.Legend.LegendEntries
                Dim rs = TryCast(entry.InputRecordset, PClient.GRecordsetClass)
                If Not entry.Locatable OrElse rs Is Nothing Then Continue For
                Dim i = rs.Fields.FindIndex(Function(f) String.Equals(f.Name, entry.GeometryFieldName, StringComparison.OrdinalIgnoreCase))
                For row = 0 To rs.Rows.Count - 1
                    If located.MaxNumOfObjects > 0 AndAlso located.Count >= located.MaxNumOfObjects Then Return
                    Dim blob = rs.Rows(row)(i)
                    If Not IsDBNull(blob) AndAlso Nts.ToNts(PBasic.GeometryStorage.FromBlob(DirectCast(blob, Byte()))).Distance(target) <= tolerance Then
                        located.Add(New LocatedObject(rs, row, entry.GeometryFieldName))
                    End If
                Next
            Next
        End Sub
    End Module

    <ProgId("GeoMedia.SnapService")>
    Public Class SnapService
        ''' <summary>World distance.</summary>
        Public Property SnapTolerance As Double
        Public Property SnapTypes As Integer = EnableSnapTypeConstants.gmssAllSnaps

        ''' <summary>Snaps to the geometry in the located object's recordset's current row.</summary>
        Public Function SnapToLocatedObject(ByVal located As LocatedObject, ByVal inputPoint As PBasic.point, ByRef keys As Object, ByRef geometry As Object,
                                            ByRef snapPoint As PBasic.point, ByRef snapType As Integer, ByRef distance As Double,
                                            ByRef info1 As Integer, ByRef info2 As Integer) As Boolean
            geometry = located.CurrentGeometry()
            Return Snap(geometry, inputPoint, snapPoint, snapType, distance)
        End Function

        ''' <summary>snapPoint stays Nothing when nothing lies within the tolerance.</summary>
        Public Function SnapToGeometry(ByVal geometry As Object, ByVal inputPoint As PBasic.point, ByRef keys As Object, ByRef snapPoint As PBasic.point,
                                       ByRef snapType As Integer, ByRef distance As Double, ByRef info1 As Integer, ByRef info2 As Integer,
                                       ByRef extra As Object) As Boolean
            snapPoint = Nothing
            Return Snap(geometry, inputPoint, snapPoint, snapType, distance)
        End Function

        Private Function Snap(ByVal geometry As Object, ByVal p As PBasic.point, ByRef snapPoint As PBasic.point, ByRef snapType As Integer, ByRef distance As Double) As Boolean
            Dim at As New Coordinate(p.X, p.Y)
            If (SnapTypes And 1) <> 0 Then
                Dim nearest = PBasic.Vertices(geometry).OrderBy(Function(v) at.Distance(New Coordinate(v.X, v.Y))).First()
                Dim d = at.Distance(New Coordinate(nearest.X, nearest.Y))
                If d <= SnapTolerance Then
                    snapPoint = PBasic.CopyPoint(nearest) : snapType = 1 : distance = d
                    Return True
                End If
            End If
            Dim g = Nts.ToNts(geometry)
            If (SnapTypes And 2) = 0 OrElse g.Dimension = Dimension.Point Then Return False
            Dim onEdge = DistanceOp.NearestPoints(If(g.Dimension = Dimension.Surface, g.Boundary, g), Nts.Factory.CreatePoint(at))(0)
            If at.Distance(onEdge) > SnapTolerance Then Return False
            snapPoint = New PBasic.point With {.X = onEdge.X, .Y = onEdge.Y} : snapType = 2 : distance = at.Distance(onEdge)
            Return True
        End Function
    End Class

#End Region

End Namespace
