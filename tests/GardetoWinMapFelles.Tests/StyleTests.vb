Imports System.IO
Imports Intergraph.GeoMedia.PView

''' <summary>modStyles: default styles, their properties, area parts, named styles and symbols.</summary>
Public Class StyleTests
    Inherits HostTest

    ''' <summary>
    ''' Reads each named property through modStyles, keeping the order of the names.
    ''' </summary>
    Private Shared Function Values(style As StyleDefinition, ParamArray names As String()) As Object()
        Return names.Select(Function(n) modStyles.GetStyleProperty(style, n)).ToArray()
    End Function

    <Fact>
    Public Sub DefaultStylesAreRedForEachGeometryCode()
        ' Code 1 gives colour 255 and width 35, code 10 a 200-sized handle with source "6", and
        ' code 5 Arial at 300.
        Assert.Equal(New Object() {255, 35}, Values(modStyles.GetStyleObject(1), "Color", "Width"))
        Assert.Equal(New Object() {200.0, 255, "6"}, Values(modStyles.GetStyleObject(10), "Size", "OverrideColor", "Source"))
        Assert.Equal(New Object() {255, "Arial", 300.0}, Values(modStyles.GetStyleObject(5), "Color", "FontName", "FontSize"))
        Dim area As StyleDefinition = modStyles.GetStyleObject(2)
        ' In the area style, part 1 is the fill, with translucency 40, and part 0 is the boundary,
        ' with colour 255, width 40 and translucency 50.
        Assert.Equal(New Object() {40}, Values(area.StyleDefinitions(1).StyleDefinitions(0), "Translucency"))
        Assert.Equal(New Object() {255, 40, 50}, Values(area.StyleDefinitions(0).StyleDefinitions(0), "Color", "Width", "Translucency"))
        Assert.NotNull(modStyles.GetStyleObject(3))
        ' Code 3 has a default style, but code 4 has none and gives Nothing.
        Assert.Null(modStyles.GetStyleObject(4))
        ' The size argument goes straight into Size for symbols and into FontSize for text.
        Assert.Equal(New Object() {150.0, 400.0}, {Values(modStyles.GetSymbolStyle(150), "Size")(0), Values(modStyles.GetTextStyle(400), "FontSize")(0)})
    End Sub

    <Fact>
    Public Sub AreaFillAndBoundaryAreSetInPlace()
        Dim area = modStyles.GetAreaStyle()
        modStyles.SetAreaFillColor(area, 7)
        modStyles.SetAreaBoundaryColor(area, 8)
        modStyles.SetAreaBoundaryWidth(area, 9)
        modStyles.SetAreaBoundaryTranslucency(area, 10)
        ' Setting the fill colour leaves the fill's translucency at 40.
        Assert.Equal(New Object() {7, 40}, Values(area.StyleDefinitions(1).StyleDefinitions(0), "Color", "Translucency"))
        modStyles.SetAreaFillOff(area)
        ' Turning the fill off sets translucency to 100 and keeps the colour.
        Assert.Equal(New Object() {7, 100}, Values(area.StyleDefinitions(1).StyleDefinitions(0), "Color", "Translucency"))
        Assert.Equal(New Object() {8, 9, 10}, Values(area.StyleDefinitions(0).StyleDefinitions(0), "Color", "Width", "Translucency"))
        Using box As New MessageBoxCloser()
            ' A line style has no area parts, so the call only shows one message.
            modStyles.SetAreaFillColor(modStyles.GetLineStyle(), 1)
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub PropertiesAreReadAndWrittenByNameOrIndexAndAMissingOneIsShown()
        Dim style = modStyles.GetLineStyle()
        ' The index overload also stores an expression. A later write by name, ignoring case,
        ' changes the value but leaves that expression in place.
        modStyles.SetStyleProperty(style, 2, 12.5, "Width * 2")
        modStyles.SetStyleProperty(style, "width", 3.0)
        Assert.Equal(3.0, modStyles.GetStyleProperty(style, "Width"))
        Assert.Equal("Width * 2", style.StyleProperties(2).Expression)
        Using box As New MessageBoxCloser()
            ' A line style has no Size, so reading it gives Nothing and each access shows a
            ' message.
            Assert.Null(modStyles.GetStyleProperty(style, "Size"))
            modStyles.SetStyleProperty(style, "Size", 1)
            Assert.Equal(2, box.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NamedStyleIsFoundInTheDocumentIgnoringCase()
        Dim road = modStyles.GetLineStyle()
        road.Name = "Road"
        App.Document.StyleFolder.Styles.Add(modStyles.GetTextStyle())
        App.Document.StyleFolder.Styles.Add(road)
        ' Lookup skips the unnamed text style and ignores case. An unknown name gives Nothing.
        Assert.Same(road, modStyles.GetNamedStyleFromStyleRootFolder("ROAD"))
        Assert.Null(modStyles.GetNamedStyleFromStyleRootFolder("Rail"))
        ' Without the application, there is no document to search, so the lookup gives Nothing
        ' with one message.
        gobjGeoApp = Nothing
        Using box As New MessageBoxCloser()
            Assert.Null(modStyles.GetNamedStyleFromStyleRootFolder("Road"))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub SymbolsAreTakenFromTheSymbolFile()
        Dim file = Path.GetTempFileName()
        Try
            ' The symbol file is read one name per line.
            IO.File.WriteAllLines(file, {"PinRed", "PinBlue", "Star"})
            Dim pin = modStyles.GetFSMSymbol(file, "pinblue")
            ' Source is the file path, a semicolon and the name as asked for, keeping its case.
            ' The renderer is FSM, with no override colour, rotation 90 and size 500.
            Assert.Equal(New Object() {file & ";pinblue", "FSM", Nothing, 90.0, 500},
                         Values(pin, "Source", "SymbolRendererName", "OverrideColor", "Rotation", "Size"))
            ' Without a name, the first symbol in the file is taken.
            Assert.Equal(file & ";PinRed", modStyles.GetStyleProperty(modStyles.GetFSMSymbol(file), "Source"))
            Assert.Null(modStyles.GetFSMSymbol(file, "Moon"))
            Assert.Null(modStyles.GetFSMSymbol(file & ".gone", "Star"))
            ' Index 2 gives the second name. When a name is passed it wins over the index, even
            ' over 4, which lies past the three lines. With no arguments, the first name is taken.
            Assert.Equal({"PinBlue", "Star", "PinRed"},
                         {modStyles.PS_GetAndAddSymbol(file, 2).Name, modStyles.PS_GetAndAddSymbol(file, 4, "Star").Name, modStyles.PS_GetAndAddSymbol(file).Name})
            Assert.Null(modStyles.PS_GetAndAddSymbol(file, strSymbol:="Moon"))
            Assert.Null(modStyles.PS_GetAndAddSymbol(file & ".gone"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
