''' <summary>
''' Plays a map command, the library's caller: sets gobjGeoApp to the (stand-in) GeoMedia application with a
''' document, a map window and a connection holding one small table, then uses the library on it.
''' </summary>
Module Program
    Sub Main()
        Dim app As New GeoMedia.Application()
        Dim window As New GeoMedia.MapWindow()
        app.ActiveWindow = window
        gobjGeoApp = app

        ' The table ROADS: a polyline geometry stored in the server's coordinate system, an ID and a NAME, three rows.
        Dim server As New PCSS.CoordSystem()
        Dim conn As New PClient.Connection With {.Name = "Example"}
        Dim table As New GDO.GTableDef With {.Name = "ROADS"}
        table.GFields.Append(New PClient.GFieldClass With {.Name = "ID", .Type = 4})
        table.GFields.Append(New PClient.GFieldClass With {.Name = "NAME", .Type = 10})
        table.GFields.Append(New PClient.GFieldClass With {.Name = "GEOM", .Type = 32, .SubType = 1, .CoordSystemGUID = server.GUID})
        conn.Database.GTableDefs.Append(table)
        Dim rs As PClient.GRecordset = Nothing
        modRecordset.CreateRecordset(Nothing, conn, "ROADS", "", rs, False)
        For Each road In {({1, "E6", 0, 0, 10, 10}), ({2, "E18", 0, 10, 10, 0}), ({3, "Rv4", 20, 0, 20, 10})}
            rs.AddNew()
            rs.SetValue("ID", CInt(road(0)))
            rs.SetValue("NAME", CStr(road(1)))
            rs.SetGeometry("GEOM", Polyline(CDbl(road(2)), CDbl(road(3)), CDbl(road(4)), CDbl(road(5))))
            rs.Update()
        Next

        ' Open it with an attribute filter and print each row.
        Dim view = CType(window.MapView, MapviewLib.GMMapView)
        modRecordset.CreateRecordset(view, conn, "ROADS", "ID < 3", rs)
        rs.MoveFirst()
        Do Until rs.EOF
            Console.WriteLine("Row: ID {0}, NAME {1}", rs.GetInteger("ID"), rs.GetString("NAME"))
            rs.MoveNext()
        Loop

        ' Intersect two polylines.
        Dim points As New PBasic.Points()
        Dim count = NoGeometryMath.geomath_IntersectPolylines(Polyline(0, 0, 10, 10), Polyline(0, 10, 10, 0), False, points)
        For i = 1 To count
            Console.WriteLine("Intersection: ({0}, {1})", points.Item(i).X, points.Item(i).Y)
        Next

        ' Show the recordset in the legend and mark its rows.
        modDisplayFeature.DisplayGRecordset(view, rs, "Roads")
        Dim marks As New clsMarkObjects()
        marks.SetMapView(view)
        Dim marked = marks.MarkAll(rs)
        Console.WriteLine("Legend entries: {0}", view.Legend.LegendEntries.Count)
        Console.WriteLine("Marked geometries: {0}", marked)
    End Sub

    Private Function Polyline(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As PBasic.PolylineGeometry
        Dim line As New PBasic.PolylineGeometry()
        For Each xy In {({x1, y1}), ({x2, y2})}
            Dim p As New PBasic.point With {.X = xy(0), .Y = xy(1)}
            line.Points.Add(p)
        Next
        Return line
    End Function
End Module
