' Builds and adjusts GeoMedia PView style definitions for red map graphics. Each builder gets a
' named base style from a newly created GeoMedia.StyleService and then edits its properties
' through SetStyleProperty, which looks each property up by name. GetStyleObject turns an integer
' code into one of these builders. The area helpers reach into the nested StyleDefinitions tree of
' an area style by fixed child positions, so they expect the layout that GetAreaStyle starts from.
' Intermediate COM references go to the NO release helpers in Finally blocks, while the returned
' style stays alive for the caller; failures inside the Try blocks are shown in a message box and
' not rethrown.
Imports Intergraph.GeoMedia

#Region " Generelle funksjoner jobber med style-objekter "
Public Module modStyles
    ''' <summary>
    ''' Maps a code to a builder: 10 gives the symbol style, 5 the text style, 2 the area style and
    ''' 1 the line style, each with its default settings, and 3 gives the service's "Compound Style"
    ''' with no property edits. Any other value matches no Case, so objStyle stays Nothing and so
    ''' does the result. For example, GetStyleObject(2) returns the red area style that GetAreaStyle
    ''' builds.
    ''' </summary>
    Public Function GetStyleObject(iGeometryType As Integer) As Object
        '
        ' Definer en standard style avhengig av type objekt
        '
        Dim objStyle As PView.StyleDefinition = Nothing

        ' Preset so that an exception caught below makes the function return Nothing.
        GetStyleObject = Nothing

        Try
            Select Case iGeometryType
                Case 10
                    objStyle = GetSymbolStyle()
                Case 5
                    objStyle = GetTextStyle()
                Case 2
                    objStyle = GetAreaStyle()
                Case 1
                    objStyle = GetLineStyle()
                Case 3
                    '
                    ' Hent samlet-geometri-style
                    '
                    Dim oStyleService As PView.StyleService = Nothing

                    ' The compound branch creates its own short-lived service, because the other
                    ' branches create and release theirs inside their own builders.
                    oStyleService = NOCreateComObject("GeoMedia.StyleService")
                    oStyleService.GetStyle("Compound Style", objStyle)
                    NOFinalReleaseComObject(oStyleService)
                    If (Not oStyleService Is Nothing) Then oStyleService = Nothing
            End Select
            GetStyleObject = objStyle

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetLineStyle")
        End Try
    End Function
    ''' <summary>
    ''' Red simple line with width 35 and unconstrained unit type. The StyleService is released in
    ''' Finally on both paths, while objStyle is the return value and is not released here.
    ''' </summary>
    Public Function GetLineStyle() As PView.StyleDefinition
        Dim objStyleService As PView.StyleService = Nothing
        Dim objStyle As PView.StyleDefinition = Nothing

        GetLineStyle = Nothing

        Try
            objStyleService = NOCreateComObject("GeoMedia.StyleService")
            objStyleService.GetStyle("Simple Line Style", objStyle)
            SetStyleProperty(objStyle, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
            ' RGB packs red into the low byte and green and blue above it, so RGB(255, 0, 0) is
            ' 255, the red used by most builders in this module.
            SetStyleProperty(objStyle, "Color", RGB(255, 0, 0))
            SetStyleProperty(objStyle, "Width", 35)
            GetLineStyle = objStyle

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetLineStyle")
        Finally
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Function
    '
    Public Function GetAreaStyle() As PView.StyleDefinition
        ' Starts from the service's "Area Style" and edits two branches of its StyleDefinitions
        ' tree. The first child of child 1 gets translucency 40, and the first child of child 0
        ' becomes red with width 40 and translucency 50 in unconstrained units. The SetArea*
        ' helpers address these same two paths, so any change to the indexing here must be matched
        ' there.
        Dim objStyleService As PView.StyleService = Nothing
        Dim objStyle As PView.StyleDefinition = Nothing
        Dim objSubStyleSub2 As PView.StyleDefinition = Nothing
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubStyles As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles As PView.StyleDefinitions = Nothing
        Dim objSubStyleSub1 As PView.StyleDefinition = Nothing
        Dim objSubSubStylesSub As PView.StyleDefinitions = Nothing

        GetAreaStyle = Nothing

        Try
            objStyleService = NOCreateComObject("GeoMedia.StyleService")
            objStyleService.GetStyle("Area Style", objStyle)
            SetStyleProperty(objStyle, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
            '
            objSubStyles = objStyle.StyleDefinitions
            ' Index 0 is used alongside 1, so this collection is addressed from zero, unlike the
            ' Styles loop further down, which runs from 1 to Count.
            objSubStyle1 = objSubStyles(1)
            objSubSubStyles = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles(0)
            SetStyleProperty(objSubStyle2, "Translucency", 40)
            '
            objSubStyleSub1 = objSubStyles(0)
            objSubSubStylesSub = objSubStyleSub1.StyleDefinitions
            objSubStyleSub2 = objSubSubStylesSub(0)
            SetStyleProperty(objSubStyleSub2, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
            SetStyleProperty(objSubStyleSub2, "Color", RGB(255, 0, 0))
            SetStyleProperty(objSubStyleSub2, "Width", 40)
            SetStyleProperty(objSubStyleSub2, "Translucency", 50)
            '
            GetAreaStyle = objStyle

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetAreaStyle")
        Finally
            ' All intermediate children and collections are released, but objStyle is not, because
            ' it is the return value.
            NOFinalReleaseComObject(objSubStyleSub2)
            If (Not objSubStyleSub2 Is Nothing) Then objSubStyleSub2 = Nothing
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles)
            If (Not objSubSubStyles Is Nothing) Then objSubSubStyles = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStylesSub)
            If (Not objSubSubStylesSub Is Nothing) Then objSubSubStylesSub = Nothing
            NOFinalReleaseComObject(objSubStyleSub1)
            If (Not objSubStyleSub1 Is Nothing) Then objSubStyleSub1 = Nothing
            NOFinalReleaseComObject(objSubStyles)
            If (Not objSubStyles Is Nothing) Then objSubStyles = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Function
    '
    Public Function GetSymbolStyle(Optional ByVal size As Double = 200) As PView.StyleDefinition
        Dim objStyleService As PView.StyleService = Nothing
        Dim objStyle As PView.StyleDefinition = Nothing

        GetSymbolStyle = Nothing

        Try
            objStyleService = NOCreateComObject("GeoMedia.StyleService")
            objStyleService.GetStyle("Symbol Style", objStyle)
            SetStyleProperty(objStyle, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
            SetStyleProperty(objStyle, "Size", size)
            SetStyleProperty(objStyle, "OverrideColor", RGB(255, 0, 0))
            SetStyleProperty(objStyle, "Source", "6")
            GetSymbolStyle = objStyle

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetSymbolStyle")
        Finally
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Function
    '
    Public Function GetTextStyle(Optional ByVal size As Double = 300) As PView.StyleDefinition
        ' Red Arial text whose FontSize is the size argument, which defaults to 300.
        Dim objStyleService As PView.StyleService = Nothing
        Dim objStyle As PView.StyleDefinition = Nothing

        GetTextStyle = Nothing

        Try
            objStyleService = NOCreateComObject("GeoMedia.StyleService")
            objStyleService.GetStyle("Text Style", objStyle)
            SetStyleProperty(objStyle, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
            SetStyleProperty(objStyle, "Color", RGB(255, 0, 0))
            SetStyleProperty(objStyle, "FontName", "Arial")
            SetStyleProperty(objStyle, "FontSize", size)
            GetTextStyle = objStyle

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetTextStyle")
        Finally
            ' Only the local variable is cleared here. The function result already holds the
            ' reference, so the caller still receives the style.
            If (Not objStyle Is Nothing) Then objStyle = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Function
    '
    Public Function GetFSMSymbol(Optional ByVal strFile As String = "", Optional ByVal strSym As String = "") As PView.StyleDefinition
        ' Returns a symbol style taken from a symbol file, but only after checking that the file
        ' lists the requested symbol. If the symbol is not found, the result is Nothing and no
        ' message is shown. Empty arguments default to NoMarker.fsm in the application directory
        ' and to the symbol "PinRed".
        Dim objStyleService As PView.StyleService = Nothing
        Dim objStyle As PView.StyleDefinition = Nothing
        Dim oSymbolProps As PView.SymbolFileProperties = Nothing
        Dim blnSymbFound As Boolean = False

        GetFSMSymbol = Nothing

        Try
            Dim strSymName As String
            Dim strSymFile As String

            If strFile = "" Then
                strSymFile = My.Application.Info.DirectoryPath & "\NoMarker.fsm"
            Else
                strSymFile = strFile
            End If
            '
            If strSym = "" Then
                strSymName = "PinRed"
            Else
                strSymName = strSym
            End If

            ' This inner Try swallows a COMException raised while reading the file or its names,
            ' which leaves blnSymbFound False so that no style is created. Other exception types
            ' reach the outer Catch.
            Try
                oSymbolProps = NOCreateComObject("Geomedia.FSMSymbolRenderer")
                oSymbolProps.Source = strSymFile
                ' A Nothing name list counts as not found.
                If Not oSymbolProps.SymbolNames Is Nothing Then
                    Dim avSymNames As String()
                    Dim avSymName As String
                    avSymNames = oSymbolProps.SymbolNames
                    For Each avSymName In avSymNames
                        ' Text comparison ignores case, so "pinred" matches "PinRed". The first
                        ' match ends the loop.
                        If StrComp(avSymName.ToString, strSymName, CompareMethod.Text) = 0 Then
                            blnSymbFound = True
                            Exit For
                        End If
                    Next
                End If
            Catch exc As System.Runtime.InteropServices.COMException
            End Try

            ' The StyleService is created only after the symbol has been confirmed, so a failed
            ' lookup never touches it.
            If blnSymbFound Then
                objStyleService = NOCreateComObject("GeoMedia.StyleService")
                objStyleService.GetStyle("Symbol Style", objStyle)
                SetStyleProperty(objStyle, "UnitType", PView.StyleUnitTypeConstants.gmStyleUnitTypeUnconstrained)
                SetStyleProperty(objStyle, "SymbolRendererName", "FSM")
                ' Source joins the file path and the symbol name with a semicolon, for example the
                ' defaults give "<app dir>\NoMarker.fsm;PinRed".
                SetStyleProperty(objStyle, "Source", strSymFile & ";" & strSymName)
                ' OverrideColor is set to Nothing instead of red, unlike GetSymbolStyle. The
                ' rotation of 90 and the size of 500 are fixed here and are not taken from
                ' parameters.
                SetStyleProperty(objStyle, "OverrideColor", Nothing)
                SetStyleProperty(objStyle, "Rotation", 90.0)
                SetStyleProperty(objStyle, "Size", 500)
                GetFSMSymbol = objStyle
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetFSMSymbol")
        Finally
            If Not oSymbolProps Is Nothing Then
                NOFinalReleaseComObject(oSymbolProps)
                oSymbolProps = Nothing
            End If
            If Not objStyle Is Nothing Then
                ' objStyle is released only when it was not handed out, which happens when an
                ' error occurs after GetStyle but before the result is assigned. A returned style
                ' must stay alive for the caller.
                If GetFSMSymbol Is Nothing Then
                    NOFinalReleaseComObject(objStyle)
                End If
                objStyle = Nothing
            End If
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Function
    '
    Public Function GetStyleProperty(ByVal objStyle As PView.StyleDefinition, ByVal vIndex As Object) As Object
        ' Reads one property value through vIndex, which is passed straight to the StyleProperties
        ' collection. If the style is Nothing or the property is missing, the error is shown and
        ' Nothing is returned, so a Nothing result does not tell an error apart from a property
        ' whose value is Nothing.
        Dim objStyleProperties As PView.StyleProperties = Nothing
        Dim objStyleProperty As PView.StyleProperty = Nothing

        GetStyleProperty = Nothing

        Try
            objStyleProperties = objStyle.StyleProperties
            ' vIndex can be a property name such as "Color"; the code in this module always passes
            ' names.
            objStyleProperty = objStyleProperties(vIndex)
            GetStyleProperty = objStyleProperty.Value

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.GetStyleProperty")
        Finally
            NOFinalReleaseComObject(objStyleProperty)
            objStyleProperty = Nothing
            NOFinalReleaseComObject(objStyleProperties)
            objStyleProperties = Nothing
        End Try
    End Function
    '
    Public Sub SetStyleProperty(ByRef objStyle As PView.StyleDefinition, ByVal vIndex As Object, ByVal Value As Object, Optional ByVal sExpression As String = "")
        ' The shared setter for the builders and the SetArea* helpers. It finds the property
        ' through vIndex and writes Value. It writes Expression only when sExpression is
        ' non-empty, so the default leaves any existing expression untouched. Errors are shown and
        ' swallowed, so a caller carries on and may return a partly configured style.
        Dim objStyleProperties As PView.StyleProperties = Nothing
        Dim objStyleProperty As PView.StyleProperty = Nothing

        Try
            objStyleProperties = objStyle.StyleProperties
            objStyleProperty = objStyleProperties(vIndex)
            objStyleProperty.Value = Value
            If sExpression.Length > 0 Then objStyleProperty.Expression = sExpression

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modStyles.SetStyleProperty")
        Finally
            ' The property wrappers are released here whether or not the write succeeded.
            NOFinalReleaseComObject(objStyleProperty)
            objStyleProperty = Nothing
            NOFinalReleaseComObject(objStyleProperties)
            objStyleProperties = Nothing
        End Try
    End Sub
    '
    Public Function PS_GetAndAddSymbol(ByVal strSymbolFileName As String, _
                                       Optional ByVal Index As Integer = -1, _
                                       Optional ByVal strSymbol As String = "", _
                                       Optional ByVal cboSymbolCombo As Object = Nothing) As PView.Symbol
        ' Loads a symbol from a symbol file by position or by name. An Index within 1..Count picks
        ' that entry. Otherwise a non-empty strSymbol is used as given, without checking that it
        ' exists, and failing that the first name is used.
        Dim objSymbolFileService As PView.SymbolFileService = Nothing
        Dim objSymbol As PView.Symbol = Nothing
        Dim colSymbols As PView.SymbolNames = Nothing

        PS_GetAndAddSymbol = Nothing

        Try
            objSymbolFileService = NOCreateObject("GeoMedia.SymbolFileService")
            ' Any error while opening the file or fetching the symbol is absorbed here and gives
            ' Nothing without a message. Finally still runs after the Return, so the name list and
            ' the service are released on that path too.
            Try
                With objSymbolFileService

                    .FileName = strSymbolFileName
                    colSymbols = .SymbolNames
                    Dim lngCount As Long = colSymbols.Count
                    Dim strSym As String
                    ' Worked case with 5 names: Index 3 picks the third name. Index 0 or 9 falls
                    ' through to strSymbol, or to the first name when strSymbol is empty.
                    If Index >= 1 And Index <= lngCount Then
                        strSym = colSymbols.Item(Index)
                    Else
                        If strSymbol <> "" Then
                            strSym = strSymbol
                        Else
                            strSym = colSymbols.Item(1)
                        End If
                    End If

                    objSymbol = .GetSymbol(strSym)

                End With

                PS_GetAndAddSymbol = objSymbol
            Catch ex As Exception
                PS_GetAndAddSymbol = Nothing
                Return Nothing
            End Try

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modStyles.PS_GetAndAddSymbol")
        Finally
            If (Not colSymbols Is Nothing) Then
                NOReleaseComObject(colSymbols)
                colSymbols = Nothing
            End If
            '
            If (Not objSymbolFileService Is Nothing) Then
                NOReleaseComObject(objSymbolFileService)
                objSymbolFileService = Nothing
            End If
            ' Clearing the local does not change the value already stored as the function result.
            objSymbol = Nothing
        End Try
    End Function
    '
    Public Sub SetAreaFillColor(ByVal objStyle As PView.StyleDefinition, ByVal styleColor As Integer)
        ' Sets Color on the first child of child 1, the branch that GetAreaStyle gives
        ' translucency 40, so it expects an area-style tree. A style without that nesting fails at
        ' the index lookup, and the error is shown with its stack trace and not rethrown. The
        ' caller keeps ownership of objStyle.
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles1 As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles2 As PView.StyleDefinitions = Nothing

        Dim objStyleService As PView.StyleService = Nothing

        Try
            objSubSubStyles1 = objStyle.StyleDefinitions
            objSubStyle1 = objSubSubStyles1.Item(1)
            objSubSubStyles2 = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles2.Item(0)
            SetStyleProperty(objSubStyle2, "Color", styleColor)

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        Finally
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles2)
            If (Not objSubSubStyles2 Is Nothing) Then objSubSubStyles2 = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStyles1)
            If (Not objSubSubStyles1 Is Nothing) Then objSubSubStyles1 = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try

    End Sub
    '
    Public Sub SetAreaBoundaryColor(ByVal objStyle As PView.StyleDefinition, ByVal styleColor As Integer)
        ' Follows child 0 to its first child, the branch that GetAreaStyle makes a red width-40
        ' line, and replaces its Color. For instance, RGB(0, 0, 255) packs to 16711680.
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles1 As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles2 As PView.StyleDefinitions = Nothing

        Dim objStyleService As PView.StyleService = Nothing

        Try
            objSubSubStyles1 = objStyle.StyleDefinitions
            objSubStyle1 = objSubSubStyles1.Item(0)
            objSubSubStyles2 = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles2.Item(0)
            SetStyleProperty(objSubStyle2, "Color", styleColor)

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        Finally
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles2)
            If (Not objSubSubStyles2 Is Nothing) Then objSubSubStyles2 = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStyles1)
            If (Not objSubSubStyles1 Is Nothing) Then objSubSubStyles1 = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try

    End Sub
    '
    Public Sub SetAreaBoundaryWidth(ByVal objStyle As PView.StyleDefinition, ByVal styleWidth As Integer)
        ' Takes the same child 0 path as SetAreaBoundaryColor but writes Width, which GetAreaStyle
        ' first sets to 40.
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles1 As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles2 As PView.StyleDefinitions = Nothing

        Dim objStyleService As PView.StyleService = Nothing

        Try
            objSubSubStyles1 = objStyle.StyleDefinitions
            objSubStyle1 = objSubSubStyles1.Item(0)
            objSubSubStyles2 = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles2.Item(0)
            SetStyleProperty(objSubStyle2, "Width", styleWidth)

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        Finally
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles2)
            If (Not objSubSubStyles2 Is Nothing) Then objSubSubStyles2 = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStyles1)
            If (Not objSubSubStyles1 Is Nothing) Then objSubSubStyles1 = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Sub
    '
    Public Sub SetAreaBoundaryTranslucency(ByRef objStyle As PView.StyleDefinition, ByVal translucency As Integer)
        ' Takes the same child 0 path and writes Translucency, which GetAreaStyle first sets to
        ' 50. objStyle is ByRef but is never reassigned, so the caller's reference stays the same.
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles1 As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles2 As PView.StyleDefinitions = Nothing

        Dim objStyleService As PView.StyleService = Nothing

        Try
            objSubSubStyles1 = objStyle.StyleDefinitions
            objSubStyle1 = objSubSubStyles1.Item(0)
            objSubSubStyles2 = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles2.Item(0)
            SetStyleProperty(objSubStyle2, "Translucency", translucency)

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        Finally
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles2)
            If (Not objSubSubStyles2 Is Nothing) Then objSubSubStyles2 = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStyles1)
            If (Not objSubSubStyles1 Is Nothing) Then objSubSubStyles1 = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try
    End Sub
    '
    Public Sub SetAreaFillOff(ByRef objStyle As PView.StyleDefinition)
        ' Sets translucency 100 on the child 1 branch that SetAreaFillColor colours, replacing the
        ' 40 that GetAreaStyle gave it.
        Dim objSubStyle2 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles1 As PView.StyleDefinitions = Nothing
        Dim objSubStyle1 As PView.StyleDefinition = Nothing
        Dim objSubSubStyles2 As PView.StyleDefinitions = Nothing

        Dim objStyleService As PView.StyleService = Nothing

        Try
            objSubSubStyles1 = objStyle.StyleDefinitions
            objSubStyle1 = objSubSubStyles1.Item(1)
            objSubSubStyles2 = objSubStyle1.StyleDefinitions
            objSubStyle2 = objSubSubStyles2.Item(0)
            SetStyleProperty(objSubStyle2, "Translucency", 100)

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        Finally
            NOFinalReleaseComObject(objSubStyle2)
            If (Not objSubStyle2 Is Nothing) Then objSubStyle2 = Nothing
            NOFinalReleaseComObject(objSubSubStyles2)
            If (Not objSubSubStyles2 Is Nothing) Then objSubSubStyles2 = Nothing
            NOFinalReleaseComObject(objSubStyle1)
            If (Not objSubStyle1 Is Nothing) Then objSubStyle1 = Nothing
            NOFinalReleaseComObject(objSubSubStyles1)
            If (Not objSubSubStyles1 Is Nothing) Then objSubSubStyles1 = Nothing
            NOFinalReleaseComObject(objStyleService)
            If (Not objStyleService Is Nothing) Then objStyleService = Nothing
        End Try

    End Sub
    '
    Public Function GetNamedStyleFromStyleRootFolder(ByVal styleName As String) As PView.StyleDefinition
        ' Finds a style by name in the StyleFolder of the document reached through
        ' gobjGeoApp.Document. Both names are upper-cased before comparing, so "Roads" matches
        ' "ROADS", and the first match wins.
        Dim oFoundStyle As PView.StyleDefinition = Nothing
        Dim oDoc As GeoMedia.Document = Nothing
        '
        Try
            Dim objStyleFolder As PView.StyleFolder
            Dim oStyles As PView.Styles
            Dim lngIndex As Integer
            Dim oStyle1 As PView.StyleDefinition

            oDoc = gobjGeoApp.Document
            objStyleFolder = oDoc.StyleFolder

            oStyles = objStyleFolder.Styles
            ' Styles is walked from 1 to Count. An empty folder skips the loop and leaves the
            ' result Nothing.
            For lngIndex = 1 To oStyles.Count
                oStyle1 = oStyles.Item(lngIndex)
                If UCase(oStyle1.Name) = UCase(styleName) Then
                    ' The matched style is kept and not released, because it becomes the return
                    ' value. Exit For skips the release below, while each non-matching style is
                    ' released before the next pass.
                    oFoundStyle = oStyle1
                    Exit For
                End If
                NOReleaseComObject(oStyle1)
                oStyle1 = Nothing
            Next lngIndex
            If (Not oStyles Is Nothing) Then  'Release each step of the way
                NOReleaseComObject(oStyles)
                oStyles = Nothing
            End If
            If (Not objStyleFolder Is Nothing) Then
                NOReleaseComObject(objStyleFolder)
                objStyleFolder = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modStyles.GetNamedStyleFromStyleRootFolder")
        Finally
            ' The document reference is released in Finally on every path.
            If Not oDoc Is Nothing Then
                NOReleaseComObject(oDoc)
                oDoc = Nothing
            End If
        End Try

        ' Assigned after the Try, so a match already found is still returned even if a later
        ' release step raised an error.
        GetNamedStyleFromStyleRootFolder = oFoundStyle

    End Function
End Module
#End Region
