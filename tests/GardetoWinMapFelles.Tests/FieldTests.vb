Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient

''' <summary>In-memory recordsets, field metadata, reading and writing values and geometries, maxima and ranges.</summary>
Public Class FieldTests
    Inherits DataTest

    ''' <summary>
    ''' The in-memory recordset gets a geometry field G in the server system and an attribute field
    ''' V. The first row is given a geometry object and 4.5 for V, and the second only a stored blob
    ''' of (3, 4) and no V. A call with neither a geometry nor a blob is expected to return False.
    ''' </summary>
    <Fact>
    Public Sub InMemoryRecordsetIsMadeAndFilled()
        Dim rs = modRecordset.CreateInMemoryRS("G", Server.GUID, strAttrFieldName:="V")
        Assert.True(modRecordset.UpdateInMemoryRS(rs, "G", Spot(1, 2), Nothing, "V", 4.5))
        Assert.True(modRecordset.UpdateInMemoryRS(rs, "G", Nothing, Blob(Spot(3, 4))))
        Assert.False(modRecordset.UpdateInMemoryRS(rs, "G"))
        Assert.Equal({"G", "V"}, Names(rs))
        ' The recordset's subtype and G's field type are expected to be 3 and 32, the same pair
        ' DataTest gives the GEOM field of Roads.
        Assert.Equal({3, 32}, {rs.SubType(), rs.GFields("G").Type})
        rs.MoveFirst()
        Assert.Equal(4.5, rs.GFields("V").Value)
        rs.MoveNext()
        Assert.Equal(3.0, CType(modRecordset.GetGeometryFromRS(rs, "G"), PointGeometry).Origin.X)
        ' V was not passed for the second row, so it reads back as DBNull rather than as a zero.
        Assert.True(IsDBNull(rs.GFields("V").Value))
    End Sub

    ''' <summary>
    ''' With True as the second argument, the copy is expected to keep every field name in order,
    ''' the server GUID on GEOM, and all three rows. Rows yields ID, X and Y per row, so the
    ''' expected array holds the points (1,1), (5,5) and (9,1) that DataTest stored.
    ''' </summary>
    <Fact>
    Public Sub InMemoryCopyTakesFieldsAndRows()
        Dim source = Open("Roads")
        Using box As New MessageBoxCloser()
            Dim copy = modRecordset.CreateInMemRsFromRS(source, True)
            Assert.Empty(box.Texts)
            Assert.Equal(Names(source), Names(copy))
            Assert.Equal(Server.GUID, copy.GFields("GEOM").CoordSystemGUID)
            Assert.Equal({1.0, 1, 1, 2, 5, 5, 3, 9, 1}, Rows(copy))
        End Using
    End Sub

    ''' <summary>
    ''' The copy made without the flag starts empty, since after the first import Rows sees only the
    ''' imported rows. MoveNext leaves the source on row 2, so passing 2 imports rows 2 and 3 and
    ''' returns 2. The call without a count imports all three rows. At the last row, the same call
    ''' with 2 returns 0 and shows one message.
    ''' </summary>
    <Fact>
    Public Sub ImportCopiesRowsFromTheCurrentOneOrAll()
        Dim source = Open("Roads")
        Using box As New MessageBoxCloser()
            Dim target = modRecordset.CreateInMemRsFromRS(source)
            source.MoveNext()
            Assert.Equal(2, modRecordset.ImportInMemoryRS(source, target, 2))
            Assert.Equal({2.0, 5, 5, 3, 9, 1}, Rows(target))
            Assert.Equal(3, modRecordset.ImportInMemoryRS(source, target))
            ' The target now holds source rows 2, 3, 1, 2 and 3, so its third row is row 1, the
            ' only one with an OPENED date.
            target.MoveFirst() : target.MoveNext() : target.MoveNext()
            Assert.Equal(#5/17/2001#, target.GetDate("OPENED"))
            source.MoveLast()
            Assert.Equal(0, modRecordset.ImportInMemoryRS(source, target, 2))
            Assert.Single(box.Texts)
            Assert.Equal(6, target.RecordCount)
        End Using
    End Sub

    ''' <summary>
    ''' Owners and Roads share the field ID. The merged field list keeps Owners' OBJECTID and WHO
    ''' and then every Roads field, so ID appears once, at its Roads position. Rows pair up in
    ''' order, so the first merged row holds 10 and Ann beside ID 1 and E6. Merging three owners
    ''' with a Roads recordset filtered to one row is expected to give Nothing.
    ''' </summary>
    <Fact>
    Public Sub RecordsetsAreMergedRowByRow()
        AddTable("Owners", {"OBJECTID", 4}, {"ID", 4}, {"WHO", 10})
        AddRows("Owners", {10, 1, "Ann"}, {20, 2, "Bo"}, {30, 3, "Cy"})
        Dim merged = modRecordset.MergeRecordset(Open("Owners"), Open("Roads"))
        Assert.Equal({"OBJECTID", "WHO", "ID", "NAME", "LEN", "LIT", "OPENED", "GEOM"}, Names(merged))
        Assert.Equal({1.0, 1, 1, 2, 5, 5, 3, 9, 1}, Rows(merged))
        merged.MoveFirst()
        Assert.Equal({10, "Ann", 1, "E6"}, Enumerable.Range(0, 4).Select(Function(i) merged.GFields(i).Value))
        Assert.Null(modRecordset.MergeRecordset(Open("Owners"), Open("Roads", "ID = 1")))
    End Sub

    ''' <summary>
    ''' Five routes to the primary geometry field name and three routes to its subtype must agree.
    ''' Field lookups ignore case, since "name", "Name" and "len" all find their fields.
    ''' IsFeatureClass is expected to match Roads when one of the given names is ROADS.
    ''' </summary>
    <Fact>
    Public Sub FieldMetadataIsRead()
        Dim rs = Open("Roads")
        Assert.Equal({"GEOM", "GEOM", "GEOM", "GEOM", "GEOM"}, {modRecordset.GetGeometryFieldNameFromRS(rs), modUtilities.GetPrimaryGeometryFieldName(rs),
                     modUtilities.GetPrimaryGeometryFieldName2(Conn, "Roads"), rs.PrimaryGeometryFieldName(), New clsRSUtil().GetGeometryFieldName(rs)})
        ' The variable starts at -2, so the later check that it became 3 shows that
        ' GetGeometryName writes the subtype back through this argument.
        Dim subType = -2
        Assert.Equal("GEOM", New clsRSUtil().GetGeometryName(rs, subType))
        Assert.Equal({3, 3, 3}, {modRecordset.GetGeometryFieldSubTypeFromRS(rs), rs.SubType(), subType})
        Assert.True(modRecordset.CheckFieldExistenceRS(rs, "name") And rs.FieldExists("Name"))
        ' The GUID, 32 and 3 are the values DataTest set on GEOM; the next test shows that a
        ' different subtype or field name makes this check False.
        Assert.True(modRecordset.CheckGeometryFieldExistenceRS(rs, "GEOM", Server.GUID, 32, 3))
        Assert.True(modRecordset.IsGFieldDisplayable(rs.GFields("NAME")))
        Assert.True(modRecordset.IsGFieldKey(rs.GFields("ID")) And modRecordset.IsGFieldSpatial(rs.GFields("GEOM")))
        Assert.Equal({"ID", "ID"}, {modUtilities.GetPrimaryKeyField(rs), modUtilities.GetPrimaryKeyField2(Conn, "Roads")})
        Assert.Equal({"Roads", "Roads", "Roads", "Roads", "Roads"}, {modRecordset.GetFieldTableNameFromRS(rs, "LEN"), modRecordset.GetSourceTableFromRS(rs),
                     rs.GetFieldTableName("LEN"), CType(rs, GDO.GRecordset).GetFieldTableName("LEN"), rs.FeatureClass()})
        Assert.True(rs.IsFeatureClass("Bridges", "ROADS"))
        Assert.Equal({"LEN", "LEN", "LEN", "GEOM"}, {modRecordset.GetFieldFromRS(rs, "len").Name, rs.GetGField("len").Name,
                     CType(rs, GDO.GRecordset).GetGField("len").Name, rs.GeometryField().Name})
        Assert.False(rs.Empty())
    End Sub

    ''' <summary>
    ''' Setting the PrimaryGeometryFieldName extended property to LEN, which is not a geometry
    ''' field, makes GetGeometryFieldNameFromRS return LEN, so the property is read before the field
    ''' types. Owners has no geometry field and no rows: the name lookups give "", the subtype gives
    ''' 0, and Empty is True.
    ''' </summary>
    <Fact>
    Public Sub PrimaryGeometryPropertyWinsAndAbsentFieldsGiveNothing()
        Dim rs = Open("Roads")
        Properties(rs).SetValue("PrimaryGeometryFieldName", "LEN")
        Assert.Equal("LEN", modRecordset.GetGeometryFieldNameFromRS(rs))
        AddTable("Owners", {"ID", 4})
        Dim owners = Open("Owners")
        Assert.Equal({"", ""}, {modRecordset.GetGeometryFieldNameFromRS(owners), modUtilities.GetPrimaryGeometryFieldName(owners)})
        Assert.Equal(0, modRecordset.GetGeometryFieldSubTypeFromRS(owners))
        Assert.True(owners.Empty())
        Assert.False(modRecordset.CheckFieldExistenceRS(owners, "NAME") Or owners.FieldExists("NAME"))
        Assert.False(modRecordset.CheckGeometryFieldExistenceRS(rs, "GEOM", Server.GUID, 32, 2))
        Assert.False(modRecordset.CheckGeometryFieldExistenceRS(rs, "SHAPE", Server.GUID, 32, 3))
        ' For an in-memory recordset, FeatureClass is expected to return the value set as its Name
        ' extended property.
        Dim memory = modRecordset.CreateInMemoryRS("G", Server.GUID)
        Properties(memory).SetValue("Name", "Scratch")
        Assert.Equal("Scratch", memory.FeatureClass())
    End Sub

    ''' <summary>
    ''' DataTest sets Key and Displayable only on ID and NAME, so GEOM and LEN carry neither flag.
    ''' The displayable check on LEN returns False and is expected to show one message naming the
    ''' Displayable property.
    ''' </summary>
    <Fact>
    Public Sub FlagsOfGeometryAndUnmarkedFields()
        Dim fields = Open("Roads").GFields
        Assert.False(modRecordset.IsGFieldDisplayable(fields("GEOM")) Or modRecordset.IsGFieldKey(fields("GEOM")))
        Assert.False(modRecordset.IsGFieldKey(fields("LEN")) Or modRecordset.IsGFieldSpatial(fields("LEN")))
        Using box As New MessageBoxCloser()
            Assert.False(modRecordset.IsGFieldDisplayable(fields("LEN")))
            Assert.Contains("Displayable", box.Texts.Single())
        End Using
    End Sub

    ''' <summary>
    ''' Row 1 of Roads is read through the module functions, the recordset's extension methods and
    ''' the same methods on the GDO.GRecordset interface, both by name and by index. Indexes follow
    ''' AddTable's order: 0 ID, 1 NAME, 2 LEN, 3 LIT, 4 OPENED.
    ''' </summary>
    <Fact>
    Public Sub ValuesAreReadTyped()
        Dim rs = Open("Roads")
        Dim gdo As GDO.GRecordset = rs
        Assert.Equal({1, 1, 1, 1, 1, 1}, {modRecordset.GetIntFieldValueFromRS(rs, "ID"), modRecordset.GetIntFieldValueFromRS(gdo, "ID"),
                     rs.GetInteger("ID"), rs.GetInteger(0), gdo.GetInteger("ID"), gdo.GetInteger(0)})
        Assert.Equal({2.5, 2.5, 2.5, 2.5, 2.5}, {modRecordset.GetDoubleFieldValueFromRS(rs, "LEN"), rs.GetDouble("LEN"), rs.GetDouble(2),
                     gdo.GetDouble("LEN"), gdo.GetDouble(2)})
        Assert.Equal({"E6", "E6", "E6", "E6", "E6"}, {modRecordset.GetStringFieldValueFromRS(rs, "NAME"), rs.GetString("NAME"), rs.GetString(1),
                     gdo.GetString("NAME"), gdo.GetString(1)})
        Assert.Equal({True, True, True, True}, {rs.GetBoolean("LIT"), rs.GetBoolean(3), gdo.GetBoolean("LIT"), gdo.GetBoolean(3)})
        Assert.Equal({#5/17/2001#, #5/17/2001#, #5/17/2001#, #5/17/2001#, #5/17/2001#}, {modRecordset.GetDateFieldValueFromRS(rs, "OPENED"),
                     rs.GetDate("OPENED"), rs.GetDate(4), gdo.GetDate("OPENED"), gdo.GetDate(4)})
        Assert.Equal({"E6", "E6", "E6", "E6"}, {modRecordset.GetFieldValueFromRS(rs, "NAME"), modRecordset.GetObjectFieldValueFromRS(rs, "NAME"),
                     rs.GetValue("NAME"), rs.GetValue(1)})
        Assert.Equal("E6", gdo.GetValue(1))
    End Sub

    ''' <summary>
    ''' Row 3 holds DBNull in NAME, LEN, LIT and OPENED. The extension getters return the given
    ''' default for a null, an unknown name or index 99, and GetDate without a default gives
    ''' 1/1/1900. The module functions give 0 for numbers and MonthCalendar's MinDate for dates.
    ''' </summary>
    <Fact>
    Public Sub MissingFieldsNullsAndBadTextGiveTheDefault()
        Dim rs = Open("Roads", "ID = 3")
        Dim gdo As GDO.GRecordset = rs
        Assert.Equal({7.0, 7, 7, 7}, {rs.GetDouble("LEN", 7), rs.GetDouble("NOPE", 7), gdo.GetDouble("LEN", 7), gdo.GetDouble(99, 7)})
        Assert.Equal({"-", "-", "-", "-"}, {rs.GetString("NAME", "-"), rs.GetString(99, "-"), gdo.GetString("NAME", "-"), CStr(rs.GetValue("NAME", "-"))})
        Assert.Equal({#1/1/1900#, #1/1/1900#}, {rs.GetDate("OPENED"), gdo.GetDate("NOPE")})
        Assert.Equal({True, True}, {rs.GetBoolean("LIT", True), gdo.GetBoolean(3, True)})
        ' Subtracting 3 from the ID read lets row 3's ID join the expected zeros; reading the null
        ' NAME as an integer gives 0.
        Assert.Equal({0.0, 0, 0}, {modRecordset.GetDoubleFieldValueFromRS(rs, "LEN"), modRecordset.GetIntFieldValueFromRS(rs, "ID") - 3,
                     modRecordset.GetIntFieldValueFromRS(rs, "NAME")})
        Assert.Equal(New Windows.Forms.MonthCalendar().MinDate, modRecordset.GetDateFieldValueFromRS(rs, "OPENED"))
        Dim first = Open("Roads", "ID = 1")
        ' On row 1, NAME is "E6", which is not an integer, so both GetInteger forms fall back to
        ' the default 5.
        Assert.Equal({5, 5}, {first.GetInteger("NAME", 5), CType(first, GDO.GRecordset).GetInteger("NAME", 5)})
        Using box As New MessageBoxCloser()
            ' Each module call on the unknown field NOPE shows one message, which makes two texts.
            Assert.Null(modRecordset.GetFieldValueFromRS(rs, "NOPE"))
            Assert.Equal("", modRecordset.GetStringFieldValueFromRS(rs, "NOPE"))
            Assert.Equal(2, box.Texts.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Row 3 is put in edit mode before the writes. Its ID becomes 30, so the row is reopened by ID
    ''' = 30, and the GEOM written as DBNull reads back through GetValue as "".
    ''' </summary>
    <Fact>
    Public Sub ValuesAreWrittenIntoTheEditedRow()
        Dim rs = Open("Roads", "ID = 3")
        rs.Edit()
        Assert.True(modRecordset.SetFieldValueInRS(rs, "NAME", "Rv4") And modRecordset.SetFieldValueInRS(rs, "ID", 30) And
                    modRecordset.SetFieldValueInRS(rs, "LEN", 1.5) And modRecordset.SetFieldValueInRS(rs, "LIT", True) And
                    modRecordset.SetFieldValueInRS(rs, "OPENED", #1/2/2003#) And modRecordset.SetFieldValueInRS(rs, "GEOM", DBNull.Value))
        rs.Update()
        Dim written = Open("Roads", "ID = 30")
        Assert.Equal({"Rv4", 1.5, True, #1/2/2003#, ""}, {written.GetValue("NAME"), written.GetValue("LEN"), written.GetValue("LIT"),
                     written.GetValue("OPENED"), written.GetValue("GEOM")})
        written.Edit()
        ' Writes by name and by index hit the same fields, so the last one wins: ID 32, LEN 3.0,
        ' LIT True, OPENED 1/1/2005, and NAME "c" from SetFieldValueInRS after "a" and "b".
        written.SetValue("LEN", 2.0) : written.SetValue(2, 3.0) : written.SetValue("ID", 31) : written.SetValue(0, 32)
        written.SetValue("NAME", "a") : written.SetValue(1, "b") : written.SetObjectValue("LIT", False) : written.SetObjectValue(3, True)
        written.SetValue("OPENED", CObj(#1/1/2004#)) : written.SetValue(4, CObj(#1/1/2005#))
        Assert.True(modRecordset.SetFieldValueInRS(written, "NAME", CObj("c")))
        written.Update()
        Assert.Equal({32, "c", 3.0, True, #1/1/2005#}, Enumerable.Range(0, 5).Select(Function(i) Open("Roads", "ID = 32").GFields(i).Value))
    End Sub

    ''' <summary>
    ''' rs is never put in Edit or AddNew, so every write fails. With False as the last argument
    ''' nothing is shown, even for the unknown field NOPE. The two calls without it show one message
    ''' each, the first naming Edit or AddNew, and SetFieldValueInRS returns False.
    ''' </summary>
    <Fact>
    Public Sub FailedWritesAreShownOnlyWhenAskedFor()
        Dim rs = Open("Roads")
        Using box As New MessageBoxCloser()
            rs.SetValue("LEN", 1.5, False) : rs.SetValue(2, 1.5, False) : rs.SetValue("ID", 7, False) : rs.SetValue(0, 7, False)
            rs.SetValue("NAME", "x", False) : rs.SetObjectValue("NAME", "x", False) : rs.SetValue("NOPE", CObj(1), False)
            Assert.Empty(box.Texts)
            rs.SetValue("LEN", 1.5)
            Assert.False(modRecordset.SetFieldValueInRS(rs, "LEN", 1.5))
            Assert.Equal(2, box.Texts.Count)
            Assert.Contains("Edit or AddNew", box.Texts(0))
        End Using
    End Sub

    ''' <summary>
    ''' The target has the fields GEOM and NAME. The first copy, with True and inside AddNew, stores
    ''' row 1. The second copy, with False, is made without Edit or AddNew and leaves EditMode at 1.
    ''' After Update, the target reads NAME E18 from row 2 beside X 1 from row 1, so the second copy
    ''' did not bring the geometry.
    ''' </summary>
    <Fact>
    Public Sub FieldsAreCopiedByName()
        Dim target = modRecordset.CreateInMemoryRS("GEOM", Server.GUID, strAttrFieldName:="NAME", lFType:=10)
        target.AddNew()
        target.CopyFrom(Open("Roads", "ID = 1"), True)
        target.Update()
        target.CopyFrom(Open("Roads", "ID = 2"), False)
        Assert.Equal(1, target.EditMode)
        target.Update()
        Assert.Equal({"E18", "1"}, {target.GetString("NAME"), CStr(CType(modRecordset.GetGeometryFromRS(target, "GEOM"), PointGeometry).Origin.X)})
    End Sub

    ''' <summary>
    ''' Each write replaces the GEOM value of the edited row, and an empty field name stands for the
    ''' primary geometry field. SetValue with a geometry object is expected to store the same blob
    ''' that Blob makes. Only the last point, (8, 8), reaches the table.
    ''' </summary>
    <Fact>
    Public Sub GeometriesGoIntoAndOutOfRecords()
        Dim rs = Open("Roads", "ID = 2")
        rs.Edit()
        Dim g As Object = Spot(6, 6)
        modRecordset.SetGeometryToRS(rs, "GEOM", g)
        Assert.Equal(6.0, CType(modRecordset.GetGeometryFromRS(rs, "GEOM"), PointGeometry).Origin.X)
        rs.SetGeometry("", Spot(7, 7))
        Dim read As PointGeometry = Nothing
        rs.GetGeometryObject(read)
        Assert.Equal(7.0, read.Origin.X)
        rs.SetValue("", Spot(8, 8))
        Assert.Equal(Blob(Spot(8, 8)), rs.GetGeometry())
        rs.Update()
        Assert.Equal({2.0, 8, 8}, Rows(Open("Roads", "ID = 2")))
    End Sub

    ''' <summary>
    ''' For the unknown field SHAPE, the getters return Nothing, and GetGeometryObject overwrites
    ''' its argument with Nothing. Reading the point in GEOM into a LineGeometry variable leaves the
    ''' segment as it was, with End.X still 1. Only the module function shows a message.
    ''' </summary>
    <Fact>
    Public Sub MissingGeometryFieldsGiveNothing()
        Dim rs = Open("Roads")
        Assert.Null(rs.GetGeometry("SHAPE"))
        Assert.Null(rs.GeometryField("SHAPE"))
        Dim read As Object = "kept"
        rs.GetGeometryObject(read, "SHAPE")
        Assert.Null(read)
        Dim segment As LineGeometry = Line(0, 0, 1, 1)
        rs.GetGeometryObject(segment)
        Assert.Equal(1.0, segment.End.X)
        Using box As New MessageBoxCloser()
            Assert.Null(modRecordset.GetGeometryFromRS(rs, "SHAPE"))
            Assert.Single(box.Texts)
        End Using
    End Sub

    ''' <summary>
    ''' ID peaks at 3 and LEN at 10, from the values 2.5, 10 and null. The points (1,1), (5,5) and
    ''' (9,1) span low (1,1) to high (9,5). Given the view, whose system has a false easting of
    ''' 1000, GetRange moves X to 1001 and 1009, while Y is unchanged and Z is 0.
    ''' </summary>
    <Fact>
    Public Sub MaximumAndRangesOfATable()
        Assert.Equal({3, 10}, {modRecordset.GetMaxValueOfField(Conn, "Roads", "ID"), modRecordset.GetMaxValueOfField(Conn, "Roads", "LEN")})
        Dim low As point = Nothing, high As point = Nothing
        Assert.True(modRecordset.GetRangeRS(Open("Roads"), low, high))
        Assert.Equal({1.0, 1, 9, 5}, {low.X, low.Y, high.X, high.Y})
        Dim x1, y1, z1, x2, y2, z2 As Double
        Call New clsRSUtil().GetRange(Open("Roads"), x1, y1, z1, x2, y2, z2, View)
        Assert.Equal({1001.0, 1, 0, 1009, 5, 0}, {x1, y1, z1, x2, y2, z2})
    End Sub

    ''' <summary>
    ''' Owners is empty, so its maximum is 0, as is the maximum for the unknown field NOPE.
    ''' GetRangeRS returns False, and neither range call changes its outputs, which keep the 7 they
    ''' started with.
    ''' </summary>
    <Fact>
    Public Sub EmptyTablesAndUnknownFieldsHaveNoMaximumOrRange()
        AddTable("Owners", {"ID", 4}, {"GEOM", 32})
        Assert.Equal({0, 0}, {modRecordset.GetMaxValueOfField(Conn, "Owners", "ID"), modRecordset.GetMaxValueOfField(Conn, "Roads", "NOPE")})
        Dim low = Pt(7, 7), high = Pt(7, 7)
        Assert.False(modRecordset.GetRangeRS(Open("Owners"), low, high))
        Assert.Equal(7.0, low.X)
        Dim x1 = 7.0, y1, z1, x2, y2, z2 As Double
        Call New clsRSUtil().GetRange(Open("Owners"), x1, y1, z1, x2, y2, z2)
        Assert.Equal(7.0, x1)
    End Sub
End Class
