''' <summary>
''' Releases COM references for any number of objects in one call and adds up what the interop
''' marshaller returns, skipping Nothing and any object the release rejects; object creation is
''' handed straight to modUtilGM.NOCreateComObject.
''' </summary>
Public Class Felles
    Public Shared Function NOReleaseComObjects(ByVal ParamArray objectstorelease() As Object) As Integer
        'Metode som kan kalles for å sette referanseteller ned på ComObjects
        Dim lReferanseTeller As Integer = 0 'Midlertidig
        For Each objectToRelease As Object In objectstorelease
            If Not objectToRelease Is Nothing Then
                Try
                    ' ReleaseComObject lowers the runtime wrapper count by one and returns what is
                    ' left; a non-COM argument throws, and the empty Catch lets the remaining
                    ' arguments still be released.
                    lReferanseTeller = lReferanseTeller + System.Runtime.InteropServices.Marshal.ReleaseComObject(objectToRelease)
                Catch ex As Exception
                End Try
            End If
        Next
        Return lReferanseTeller
    End Function
    Public Shared Function NOCreateObject(ByVal strClass As String) As Object
        NOCreateObject = modUtilGM.NOCreateComObject(strClass)
    End Function
    Public Shared Function NOFinalReleaseComObjects(ByVal ParamArray objectstorelease() As Object) As Integer
        'Metode som kan kalles for å sette referanseteller ned på ComObjects
        Dim lReferanseTeller As Integer = 0 'Midlertidig
        For Each objectToRelease As Object In objectstorelease
            If Not objectToRelease Is Nothing Then
                Try
                    ' FinalReleaseComObject drops the count to zero in one step, so successful
                    ' releases add nothing to the total.
                    lReferanseTeller = lReferanseTeller + System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objectToRelease)
                Catch ex As Exception
                End Try
            End If
        Next
        Return lReferanseTeller
    End Function
End Class
