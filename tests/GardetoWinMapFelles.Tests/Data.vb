Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

''' <summary>
''' A host holding a connection Conn1 whose table Roads has the fields ID (key), NAME (displayable), LEN, LIT,
''' OPENED and GEOM (points in the server system) and three rows; and an active map window. The map view's and
''' the document's systems lie 1000 east of the server system.
''' </summary>
Public MustInherit Class DataTest
    Inherits HostTest
    Protected ReadOnly Conn As New Connection With {.Name = "Conn1"}
    Protected ReadOnly Server As New PCSS.CoordSystem()
    Protected ReadOnly View As New MapviewLib.GMMapView()

    Protected Sub New()
        Dim table = AddTable("Roads", {"ID", 4}, {"NAME", 10}, {"LEN", 7}, {"LIT", 1}, {"OPENED", 8})
        table.GFields.Append(New GFieldClass With {.Name = "GEOM", .Type = 32, .SubType = 3, .CoordSystemGUID = Server.GUID})
        Properties(table.GFields("ID")).SetValue("Key", True)
        Properties(table.GFields("NAME")).SetValue("Key", False)
        Properties(table.GFields("NAME")).SetValue("Displayable", True)
        AddRows("Roads", {1, "E6", 2.5, True, #5/17/2001#, Spot(1, 1)}, {2, "E18", 10.0, False, DBNull.Value, Spot(5, 5)},
                {3, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, Spot(9, 1)})
        For Each manager In {View.CoordSystemsMgr, App.Document.CoordSystemsMgr}
            manager.CoordSystem.RefSpaceMgr.ProjSpace.FalseEasting = 1000
        Next
        Dim window As New GeoMedia.MapWindow With {.MapView = View}
        App.Document.Windows.Add(window)
        App.ActiveWindow = window
    End Sub

    ''' <summary>A new table of fields given as name and type.</summary>
    Protected Function AddTable(name As String, ParamArray fields As Object()()) As GDO.GTableDef
        Dim table As New GDO.GTableDef With {.Name = name}
        For Each f In fields
            table.GFields.Append(New GFieldClass With {.Name = CStr(f(0)), .Type = CShort(f(1))})
        Next
        Conn.Database.GTableDefs.Append(table)
        Return table
    End Function

    ''' <summary>Appends rows through a recordset on the table; geometries are stored as blobs.</summary>
    Protected Sub AddRows(table As String, ParamArray rows As Object()())
        Dim rs = Open(table)
        For Each row In rows
            rs.AddNew()
            For i = 0 To row.Length - 1
                rs.GFields(i).Value = If(Convert.GetTypeCode(row(i)) = TypeCode.Object, Blob(row(i)), row(i))
            Next
            rs.Update()
        Next
    End Sub

    Protected Function Open(table As String, Optional filter As String = "") As GRecordset
        Dim pipe As OriginatingPipe = Nothing
        Conn.CreateOriginatingPipe(pipe)
        pipe.Table = table
        pipe.Filter = filter
        Return pipe.OutputRecordset
    End Function

    ''' <summary>A field's or a recordset's property set.</summary>
    Protected Shared Function Properties(item As Object) As ExtendedPropertySet
        Return CType(item.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)
    End Function

    Protected Shared Function Blob(geometry As Object) As Object
        Dim result As Object = Nothing
        Call New GeometryStorageService().GeometryToStorage(geometry, result)
        Return result
    End Function

    Protected Shared Function Spot(x As Double, y As Double) As PBasic.PointGeometry
        Dim g As New PBasic.PointGeometry()
        g.Origin.X = x : g.Origin.Y = y
        Return g
    End Function

    Protected Shared Function Names(rs As GRecordset) As String()
        Return rs.GFields.Cast(Of GField)().Select(Function(f) f.Name).ToArray()
    End Function

    ''' <summary>Each row's ID and its point's X and Y, from the first row on.</summary>
    Protected Shared Function Rows(rs As GRecordset, Optional field As String = "GEOM") As Double()
        Dim result As New List(Of Double)
        rs.MoveFirst()
        Do Until rs.EOF
            Dim g = CType(modRecordset.GetGeometryFromRS(rs, field), PBasic.PointGeometry)
            result.AddRange({CDbl(rs.GFields("ID").Value), g.Origin.X, g.Origin.Y})
            rs.MoveNext()
        Loop
        Return result.ToArray()
    End Function
End Class
