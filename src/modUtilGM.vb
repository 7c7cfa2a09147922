Public Module modUtilGM

   ''' <summary>
   ''' wrapper for CreateComObject
   ''' </summary>
   Public Function NOCreateObject(ByVal strClass As String) As Object
      Return NOCreateComObject(strClass)
   End Function

   ''' <summary>
   ''' Creates object based on the Startup program.
   ''' </summary>
   ''' <remarks>Caller responsible for dispose and release of Object.</remarks>
   Public Function NOCreateComObject(ByVal strClass As String) As Object
      ' If we are not running in the context of gobjGeoApp, we should create a stand-alone GeoMedia object
      If gobjGeoApp Is Nothing Then
         ' Outside the host application the class is created by ProgID as a stand-alone COM
         ' object. Inside it, the host creates the service so it belongs to the running session.
         NOCreateComObject = CreateObject(strClass)
      Else
         NOCreateComObject = gobjGeoApp.CreateService(strClass)
      End If
   End Function

   ''' <summary>
   ''' Nevner all interaksjoner mellom et Comobjekt og COM.
   ''' </summary>
   ''' <param name="o">går egentlig på IUnknown</param>
   Public Function NOFinalReleaseComObject(o As Object) As Integer
      Dim i As Integer = 0
      Try
         If Not o Is Nothing Then
            ' This drops the runtime wrapper's reference count to zero. Null input, or any
            ' exception such as a non-COM object, yields 0, so the caller cannot tell these cases
            ' from a normal release.
            i = System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
         End If
      Catch ex As Exception
      End Try
      NOFinalReleaseComObject = i
   End Function

   ''' <summary>
   ''' Decrements the reference count of this object.
   ''' </summary>
   Public Function NOReleaseComObject(o As Object) As Integer
      Dim i As Integer = 0
      Try
         If Not o Is Nothing Then
            ' The return value is the remaining reference count. It is also 0 for null input or a
            ' swallowed exception.
            i = System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
         End If
      Catch ex As Exception
      End Try
      NOReleaseComObject = i
   End Function

    Public Function GetRangeEditSvcGeoms( _
          ByVal objGES As Intergraph.GeoMedia.PClient.GeometryEditService, _
          ByRef objPntLow As Intergraph.GeoMedia.PBasic.point, _
          ByRef objPntHigh As Intergraph.GeoMedia.PBasic.point) As Boolean
        Dim objGMds As Intergraph.GeoMedia.PBasic.GeometryCollection
        Dim objGMS As Intergraph.GeoMedia.GeoMathSvc.GeoMathService = Nothing
        Dim intCount As Integer, intCounter As Integer
        objGMds = Nothing
        GetRangeEditSvcGeoms = False
        objPntLow = Nothing
        objPntHigh = Nothing
        ' Both points are created outside the Try, so a creation failure reaches the caller
        ' instead of the message box. With zero geometries they come back unfilled and the result
        ' is False.
        objPntLow = NOCreateComObject("GeoMedia.Point")
        objPntHigh = NOCreateComObject("GeoMedia.Point")
        Try
            intCount = objGES.GeometryCount()
            If intCount > 0 Then
                objGMds = NOCreateComObject("GeoMedia.GeometryCollection")
                ' Geometry indexes run from 1 to GeometryCount, so a count of 3 reads geometries
                ' 1, 2 and 3.
                For intCounter = 1 To intCount
                    objGMds.Add(objGES.GetGeometry(intCounter))
                Next
                objGMS = NOCreateComObject("GeoMedia.GeoMathService")
                objGMS.GetRange(objGMds, objPntLow, objPntHigh)
                GetRangeEditSvcGeoms = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "modUtilGM.GetRangeES")
        Finally
            ' Only the temporary collection and math service are released here. The two points are
            ' handed to the caller through ByRef.
            NOFinalReleaseComObject(objGMS)
            If Not objGMS Is Nothing Then objGMS = Nothing
            NOFinalReleaseComObject(objGMds)
            If Not objGMds Is Nothing Then objGMds = Nothing

        End Try
    End Function

    ''' <summary>
    ''' shows a form with mapwin as owner
    ''' </summary>
    Public Sub ShowModelessDialogNetGM(ByVal form As System.Windows.Forms.Form)
        ' Show the dialog on top of the parent form.
        Dim MainhWnd As Integer = gobjGeoApp.AppMainhWnd()
        ' The host's main window handle is wrapped so the modeless form is owned by that window
        ' and stays above it.
        Dim myWindowHandle As New IntPtr(MainhWnd)

        ' Create an instance of the win32window wrapper
        form.Show(New WindowWrapper(myWindowHandle))
    End Sub

    ''' <summary>
    ''' returns True if ActiveWindow in GeoMedia is a mapwindow
    ''' </summary>
    Public Function ActiveWindowIsMapWindow() As Boolean
        Dim objWin As Object = Nothing
        ActiveWindowIsMapWindow = False
        Try
            objWin = gobjGeoApp.ActiveWindow()
            If TypeOf objWin Is Intergraph.GeoMedia.GeoMedia.MapWindow Then
                ActiveWindowIsMapWindow = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' This runs on the rethrow path too, so the window reference is released either way.
            NOReleaseComObject(objWin)
            objWin = Nothing
        End Try
    End Function


End Module
