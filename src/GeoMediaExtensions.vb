' Extension methods that read, write and probe fields of GeoMedia recordsets, and helpers that
' reach the map view, query folder and coordinate system from the GeoMedia application object.
' Every field reader takes the same path: it fetches the recordset's GFields collection, indexes
' it by name or zero-based ordinal, and turns DBNull or any exception into the caller's default.
' Otherwise it converts the value with the matching VB conversion function and passes the field
' and collection to NOReleaseComObject. The writers use the same lookup but assign GField.Value,
' and show failures in a message box unless ShowError is False. The geometry helpers fill in an
' empty field name through PrimaryGeometryFieldName and use a GeometryStorageService to convert
' between stored and in-memory geometry.
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

''' <summary>
''' Being a Module, every member is shared, and with the Extension attribute each one can be called
''' as a method on its first parameter, for example rs.GetDouble("Length").
''' </summary>
<CLSCompliant(False)>
Public Module GeoMediaExtensions
#Region "Gdo.GRecordset"
    ''' <summary>
    ''' Gets a GField from the Gdo.GRecordset that corresponds to the given fieldname.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
Public Function GetGField(ByVal rs As GDO.GRecordset, ByVal fieldname As String) As GDO.GField

        ' fs is declared outside the Try so that the Finally block can reach it on every path; it
        ' is still Nothing there if rs.GFields itself threw.
        Dim fs As GDO.GFields = Nothing
        Try
            fs = rs.GFields
            ' The returned GField is not passed to NOReleaseComObject here, so handling it is left
            ' to the caller; a name the collection rejects sends control to the Catch, which
            ' returns Nothing.
            Return fs(fieldname)
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after the Return expression has been evaluated, so the collection is
            ' processed on the success path as well as after an exception.
            NOReleaseComObject(fs)
        End Try
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDouble(ByVal rs As GDO.GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Double = 0) As Double
        ' returnvalue starts out as defaultvalue, so any path that never reaches the conversion
        ' returns the default unchanged.
        Dim returnvalue As Double = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            ' If the name lookup throws, or returns Nothing so that reading Value throws, the
            ' Catch below returns defaultvalue; a DBNull value takes this branch without an
            ' exception.
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                ' CDbl accepts numeric types and numeric strings parsed in the current culture;
                ' for text such as "abc" it throws InvalidCastException, and the Catch returns
                ' defaultvalue, so a bad value and a missing field give the same result.
                returnvalue = CDbl(gf.Value)
            End If
        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        ' These calls sit after the Try rather than in a Finally, but because the Catch swallows
        ' everything they run on both paths; when the lookup failed, gf is still Nothing here.
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDouble(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Double = 0) As Double
        ' Same flow as the name overload, with the field chosen by zero-based position; an ordinal
        ' the collection rejects ends in the Catch and yields defaultvalue.
        Dim returnvalue As Double = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDbl(gf.Value)
            End If
        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetInteger(ByVal rs As GDO.GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Integer = 0) As Integer
        ' Integer reader by field name; it follows the GetDouble flow and differs only in the
        ' conversion step.
        Dim returnvalue As Integer = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                ' CInt rounds fractions to the nearest even integer, so 2.5 gives 2 and 3.5 gives
                ' 4; a value outside the Integer range throws OverflowException, which the Catch
                ' turns into defaultvalue.
                returnvalue = CInt(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetInteger(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Integer = 0) As Integer
        ' Ordinal form of the Integer reader; with defaultvalue left at 0, a null field and a
        ' stored 0 cannot be told apart by the caller.
        Dim returnvalue As Integer = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CInt(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function

    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetBoolean(ByVal rs As GDO.GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Boolean = False) As Boolean
        ' Boolean reader by name; False is returned for a null or missing field unless the caller
        ' passes another default.
        Dim returnvalue As Boolean = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            ' CBool on DBNull throws InvalidCastException, so a null field reaches the Catch from
            ' this line and still ends with defaultvalue, the same result the IsDBNull branch
            ' gives.
            returnvalue = CBool(gf.Value)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                ' CBool maps any nonzero number to True and zero to False; strings convert only if
                ' they read as True, False or a number, otherwise the Catch supplies the default.
                returnvalue = CBool(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetBoolean(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Boolean = False) As Boolean
        ' Ordinal form of the Boolean reader, with the DBNull test done before any conversion.
        Dim returnvalue As Boolean = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CBool(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function

    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetString(ByVal rs As GDO.GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As String = "") As String
        ' String reader by name; the default empty string is returned for null, missing or
        ' unconvertible values.
        Dim returnvalue As String = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                ' CStr formats numbers in the current culture, so a stored Double 1.5 becomes
                ' "1,5" where the decimal separator is a comma.
                returnvalue = CStr(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Ordinal counterpart of the String reader above, with the same fallback to defaultvalue for
    ''' DBNull, a rejected ordinal or a failed conversion.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetString(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As String = "") As String
        Dim returnvalue As String = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CStr(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDate(ByVal rs As GDO.GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As DateTime = #1/1/1900#) As DateTime
        ' Date reader by name; when no default is passed, the declared default date is returned
        ' for null or missing fields.
        Dim returnvalue As DateTime = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                ' CDate accepts Date values directly and parses strings in the current culture, so
                ' text that does not parse ends in the Catch and returns defaultvalue.
                returnvalue = CDate(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDate(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As DateTime = #1/1/1900#) As DateTime
        ' Ordinal form of the Date reader, with the same fallback rules as the name form.
        Dim returnvalue As DateTime = defaultvalue
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDate(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a Gdo.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue">
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetValue(ByVal rs As GDO.GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As String = "") As Object
        ' Unlike the typed readers, this returns the field value unconverted, as the provider
        ' boxes it, or the defaultvalue String; a Long field gives a boxed Long while a null field
        ' gives "", so callers must handle both types.
        Dim returnvalue As Object = Nothing
        Dim gf As GDO.GField = Nothing
        Dim fs As GDO.GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = gf.Value
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Returns the SourceTable of the named field. On failure it shows the message and stack trace
    ''' in a message box and returns Nothing, so unlike the readers it involves the user.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetFieldTableName(ByVal objRs As GDO.GRecordset, ByVal strFieldName As String) As String
        Dim strTemp As String
        Dim objFs As GDO.GFields = Nothing
        Dim objF As GDO.GField = Nothing

        strTemp = Nothing
        Try
            objFs = objRs.GFields
            objF = objFs(strFieldName)
            strTemp = objF.SourceTable
        Catch ex As Exception
            ' The trailing text labels the source of the message so that the box can be traced
            ' back to this routine.
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldTableName")
        Finally
            NOReleaseComObject(objF)
            objF = Nothing
            ' The collection goes through NOFinalReleaseComObject while the field goes through
            ' NOReleaseComObject, and both locals are then set to Nothing.
            NOFinalReleaseComObject(objFs)
            objFs = Nothing
        End Try
        Return strTemp
    End Function
#End Region
#Region "PClient.GRecordset"

    ''' <summary>
    ''' Gets a GField from the PClient.GRecordset that corresponds to the given fieldname.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetGField(ByVal rs As GRecordset, ByVal fieldname As String) As GField

        ' With both GeoMedia namespaces imported, the unqualified GRecordset, GField and GFields
        ' here are the PClient types; this mirrors the GDO overload, including leaving the
        ' returned field to the caller.
        Dim fs As GFields = Nothing
        Try
            fs = rs.GFields
            Return fs(fieldname)
        Catch ex As Exception
            Return Nothing
        Finally
            NOReleaseComObject(fs)
        End Try
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDouble(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Double = 0) As Double
        ' PClient Double reader by name; it has the same default-on-null-or-error rule as the GDO
        ' version.
        Dim returnvalue As Double = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDbl(gf.Value)
            End If
        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDouble(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Double = 0) As Double
        ' PClient Double reader by ordinal; positions count from 0, as the use of fs(0) elsewhere
        ' in this module shows.
        Dim returnvalue As Double = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDbl(gf.Value)
            End If
        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetInteger(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Integer = 0) As Integer
        ' PClient Integer reader by name; fractions are rounded by CInt and values out of range
        ' fall back to defaultvalue.
        Dim returnvalue As Integer = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CInt(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function

    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetInteger(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Integer = 0) As Integer
        ' PClient Integer reader by ordinal, with the same fallback on DBNull, a rejected ordinal
        ' or an overflow.
        Dim returnvalue As Integer = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CInt(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function

    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetBoolean(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As Boolean = False) As Boolean
        ' PClient Boolean reader by name; DBNull is checked before CBool, so a null field takes
        ' the default without raising an exception.
        Dim returnvalue As Boolean = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CBool(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetBoolean(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As Boolean = False) As Boolean
        ' PClient Boolean reader by ordinal; any nonzero number gives True.
        Dim returnvalue As Boolean = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CBool(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function

    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetString(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As String = "") As String
        ' PClient String reader by name; the default is the empty string unless the caller passes
        ' one.
        Dim returnvalue As String = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CStr(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetString(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As String = "") As String
        ' PClient String reader by ordinal, with numbers formatted through CStr in the current
        ' culture.
        Dim returnvalue As String = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CStr(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDate(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As DateTime = #1/1/1900#) As DateTime
        ' PClient Date reader by name; when no default is passed, the declared default date comes
        ' back for null or failed reads.
        Dim returnvalue As DateTime = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDate(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetDate(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As DateTime = #1/1/1900#) As DateTime
        ' PClient Date reader by ordinal, with the same rules as the name form.
        Dim returnvalue As DateTime = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = CDate(gf.Value)
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldname"></param>
    ''' <param name="defaultvalue">
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetValue(ByVal rs As GRecordset, ByVal fieldname As String, Optional ByVal defaultvalue As String = "") As Object
        ' Returns the raw field value, or the String defaultvalue when it is DBNull or the lookup
        ' fails, so the result type depends on the path taken.
        Dim returnvalue As Object = Nothing
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = gf.Value
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Gets a value from a PClient.GRecordset.
    ''' 
    ''' If the field does not exist or the value is DBNull, the defaultvalue will be returned.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <param name="fieldordinal"></param>
    ''' <param name="defaultvalue">
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, Optional ByVal defaultvalue As String = "") As Object
        ' Ordinal form of GetValue; as above, returnvalue starts as Nothing but every path assigns
        ' it.
        Dim returnvalue As Object = Nothing
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            If IsDBNull(gf.Value) Then
                returnvalue = defaultvalue
            Else
                returnvalue = gf.Value
            End If

        Catch ex As Exception
            returnvalue = defaultvalue
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Returns the stored value of a geometry field as it sits in the recordset, not a geometry
    ''' object; GetGeometryObject does the conversion to an object.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetGeometry(ByVal rs As GRecordset, Optional ByVal geometryfieldname As String = "") As Object
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            ' An empty name selects the recordset's primary geometry field, the same resolution
            ' used by every geometry helper in this module.
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            ' The collection is indexed once for the null test and again below to fetch the field;
            ' a null geometry returns Nothing rather than DBNull.
            If IsDBNull(fs(geometryfieldname).Value) Then
                Return Nothing
            Else

                gf = fs(geometryfieldname)
                Return gf.Value
            End If
        Catch ex As Exception
            ' Any failure, including a primary field name that cannot be found, returns Nothing,
            ' and the Finally still processes gf and fs.
            Return Nothing
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try

    End Function
    ''' <summary>
    ''' Converts the stored geometry into an object and hands it back through the ByRef parameter,
    ''' cast to T. If that cast or the service call throws, the empty Catch leaves geometryobject as
    ''' the caller passed it in.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Sub GetGeometryObject(Of T)(ByVal rs As GRecordset, ByRef geometryobject As T, Optional ByVal geometryfieldname As String = "")
        Dim GeometryCooked As Object = Nothing
        ' The storage service is created before the Try, so an error from NOCreateObject reaches
        ' the caller instead of being swallowed.
        Dim gss As GeometryStorageService = NOCreateObject("GeoMedia.GeometryStorageService")
        Dim geomField As GField = Nothing

        Try
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            ' GeometryField returns Nothing for a lookup that fails, and the branch below then
            ' sets the output to Nothing.
            geomField = GeometryField(rs, geometryfieldname)
            If geomField Is Nothing Then
                geometryobject = Nothing
            Else
                ' GetGeometry fills GeometryCooked through its second argument; CType then throws
                ' when that object is not a T, and control goes to the empty Catch.
                gss.GetGeometry(geomField, GeometryCooked)
                geometryobject = CType(GeometryCooked, T)
            End If
        Catch ex As Exception

        Finally
            NOReleaseComObject(gss)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the GField itself rather than its value, and it is not released here, so the caller
    ''' keeps the reference; GetGeometryObject relies on this.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GeometryField(ByVal rs As GRecordset, Optional ByVal geometryfieldname As String = "") As GField
        Dim gfs As GFields = Nothing

        Try
            gfs = rs.GFields
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            If IsDBNull(gfs(geometryfieldname)) Then
                Return Nothing
            Else
                Return gfs(geometryfieldname)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            NOReleaseComObject(gfs)
        End Try
    End Function
    ''' <summary>
    ''' PClient form of GetFieldTableName, with the same message box on failure and a Nothing
    ''' result.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetFieldTableName(ByVal objRs As GRecordset, ByVal strFieldName As String) As String
        Dim strTemp As String
        Dim objFs As GFields = Nothing
        Dim objF As GField = Nothing

        strTemp = Nothing
        Try
            objFs = objRs.GFields
            objF = objFs(strFieldName)
            strTemp = objF.SourceTable
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldTableName")
        Finally
            NOReleaseComObject(objF)
            objF = Nothing
            NOFinalReleaseComObject(objFs)
            objFs = Nothing
        End Try
        Return strTemp
    End Function

#Region "SetValue"
    ''' <summary>
    ''' Writes a Double to the named field. The recordset must already be in edit or add mode, and
    ''' committing the change is left to the caller.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldname As String, ByVal defaultvalue As Double, Optional ByVal ShowError As Boolean = True)
        Dim value As Double = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        ' A failed write leaves the field unchanged and is reported in a message box when ShowError is set.
        Try
            fs = rs.GFields
            gf = fs(fieldname)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                ' The message appends the SourceTable of the first field so that the user sees
                ' which table the failed write belonged to.
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Double)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Ordinal form of the Double writer, with the same error report to the user.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, ByVal defaultvalue As Double, Optional ByVal ShowError As Boolean = True)
        Dim value As Double = defaultvalue
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Double)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Overload resolution picks this for Integer arguments: an integer literal such as 5 binds
    ''' here, 5.0 binds the Double writer, and an argument typed Object binds the Object writer.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldname As String, ByVal value As Integer, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)

            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Integer)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Ordinal form of the Integer writer; an ordinal the collection rejects is reported like any
    ''' other failure.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, ByVal value As Integer, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)

            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Integer)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' String writer by name; the string is assigned as is, and any rejection by the field is
    ''' reported in the message box.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldname As String, ByVal value As String, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset String)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' String writer by ordinal, with the same reporting and release steps as the name form.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, ByVal value As String, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset String)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Because it has its own name, overload resolution never picks this in place of a typed
    ''' SetValue, so a caller can always send a boxed value straight to GField.Value.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetObjectValue(ByVal rs As GRecordset, ByVal fieldname As String, ByVal value As Object, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + " " + fs(0).SourceTable + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetObjectValue ( PClient.GRecordset Object)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Ordinal form of SetObjectValue; its message omits the table name and shows only the error
    ''' and stack trace.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetObjectValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, ByVal value As Object, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetObjectValue ( PClient.GRecordset Object)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Object writer by name, chosen by overload resolution when the argument's static type is
    ''' Object or matches none of the typed overloads.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldname As String, ByVal value As Object, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldname)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Object)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Object writer by ordinal; the value is assigned without conversion, so the field provider
    ''' decides whether it accepts the type.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal fieldordinal As Integer, ByVal value As Object, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing

        Try
            fs = rs.GFields
            gf = fs(fieldordinal)
            gf.Value = value
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset Object)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
        End Try
    End Sub
    ''' <summary>
    ''' Converts an in-memory geometry into its stored form with GeometryToStorage and writes that
    ''' form into the field; an empty name selects the primary geometry field.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetGeometry(ByVal rs As GRecordset, ByVal geometryfieldname As String, ByVal geometryobject As Object, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing
        Dim geometryCooked As Object = Nothing
        ' The service is created through NOCreateComObject before the Try, so a failure to create
        ' it reaches the caller rather than the message box.
        Dim gss As GeometryStorageService = NOCreateComObject("GeoMedia.GeometryStorageService")

        Try
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            fs = rs.GFields
            gf = fs(geometryfieldname)
            ' The field is looked up before the geometry is converted, so a missing field fails
            ' before any conversion is attempted.
            gss.GeometryToStorage(geometryobject, geometryCooked)
            gf.Value = geometryCooked
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetGeometry ( PClient.GRecordset Object)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
            ' The service is processed in the Finally together with the field and collection, on
            ' both success and failure.
            NOReleaseComObject(gss)
        End Try
    End Sub
    ''' <summary>
    ''' PointGeometry is a more specific parameter type than Object, so a point argument binds here
    ''' instead of the Object writer and gets converted to storage form instead of being assigned
    ''' raw.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
   Public Sub SetValue(ByVal rs As GRecordset, ByVal geometryfieldname As String, ByVal value As PBasic.PointGeometry, Optional ByVal ShowError As Boolean = True)
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing
        Dim geometryCooked As Object = Nothing
        ' The storage service is created here stand-alone by its ProgID through CreateObject,
        ' not through the host.
        Dim gss As GeometryStorageService = CreateObject("GeoMedia.GeometryStorageService")

        Try
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            fs = rs.GFields
            gf = fs(geometryfieldname)
            ' The point goes through the same GeometryToStorage step as SetGeometry before it is
            ' written into the field.
            gss.GeometryToStorage(value, geometryCooked)
            gf.Value = geometryCooked
        Catch ex As Exception
            If ShowError Then
                MsgBox(ex.Message + vbLf + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "GeomediaExtensions.SetValue ( PClient.GRecordset PointGeometry)")
            End If
        Finally
            NOReleaseComObject(gf)
            NOReleaseComObject(fs)
            NOReleaseComObject(gss)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Returns the SubType of the geometry field, using the primary field when no name is given;
    ''' any failure returns 0, so 0 also stands for a failed lookup.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function SubType(ByVal rs As GRecordset, Optional ByVal geometryfieldname As String = "") As Integer
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing


        Dim returnvalue As Integer = 0
        Try
            fs = rs.GFields
            If geometryfieldname = "" Then
                geometryfieldname = PrimaryGeometryFieldName(rs)
            End If
            gf = fs(geometryfieldname)
            ' SubType is read from the field metadata, so it works even when the current row's
            ' geometry value is null.
            returnvalue = gf.SubType

        Catch ex As Exception
            returnvalue = 0
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' Tests whether a field exists by indexing the collection and treating any exception as
    ''' absence.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function FieldExists(ByVal rs As GRecordset, ByVal fieldname As String) As Boolean
        Dim gf As GField = Nothing
        Dim fs As GFields = Nothing
        Dim returnvalue As Boolean = False

        ' The lookup uses the lower-cased name, so the result for a name with capitals depends on
        ' how the collection compares names.
        fieldname = fieldname.ToLower
        ' GFields is read outside the Try, so a Nothing recordset or a failing GFields call raises
        ' to the caller instead of returning False.
        fs = rs.GFields

        Try
            gf = fs(fieldname)
            returnvalue = True
        Catch ex As Exception
            returnvalue = False
        End Try
        NOReleaseComObject(gf)
        NOReleaseComObject(fs)

        Return returnvalue
    End Function
    ''' <summary>
    ''' A recordset counts as empty when it is Nothing or when EOF and BOF are both True. A
    ''' recordset positioned on a row gives False, and one moved past its last row gives EOF True
    ''' and BOF False, which is also False.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function Empty(ByVal rs As GRecordset) As Boolean
        If rs Is Nothing Then
            Return True
        End If
        Dim b As Boolean
        Dim e As Boolean
        ' Each Catch simply rethrows, so errors from EOF or BOF reach the caller unchanged.
        Try
            e = rs.EOF
        Catch ex As Exception
            Throw
        End Try
        Try
            b = rs.BOF
        Catch ex As Exception
            Throw
        End Try
        ' And does not short-circuit here, but both flags have already been read, so it only
        ' combines them.
        Return e And b
    End Function
    ''' <summary>
    ''' Compares the recordset's feature class name with each argument, ignoring case by
    ''' lower-casing both sides. It returns True at the first match and False when nothing matches
    ''' or no names are passed; for example, "Roads" matches the arguments "buildings", "ROADS" on
    ''' the second one.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function IsFeatureClass(ByVal rset As GRecordset, ByVal ParamArray featureclasses() As String) As Boolean
        ' This calls the module's own FeatureClass through its fully qualified name.
        Dim fc As String = Gardeto.WinMap.Felles.GeoMediaExtensions.FeatureClass(rset)
        For Each f As String In featureclasses
            ' ToLower uses the current culture for both strings.
            If fc.ToLower = f.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Gets the name of the primary geometry column.
    ''' </summary>
    ''' <param name="rs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function PrimaryGeometryFieldName(ByVal rs As GRecordset) As String
        ' Delegates to GetGeometryFieldNameFromRS in modRecordset; every geometry helper here that
        ' is given an empty name relies on this result.
        Return Gardeto.WinMap.Felles.modRecordset.GetGeometryFieldNameFromRS(rs)
    End Function
    ''' <summary>
    ''' Copies each source field value into the destination field of the same name, skipping names
    ''' the destination lacks. Spatial and graphic fields are skipped unless copygeometries is True.
    ''' Values are only assigned; committing them with Update is left to the caller.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Sub CopyFrom(ByRef destination As GRecordset, ByVal source As GRecordset, ByVal copygeometries As Boolean)
        Dim fs As GFields = Nothing
        Dim gf As GField = Nothing
        Dim sf As GField = Nothing
        Dim sfs As GFields = Nothing
        Dim i As Integer
        Dim fieldtype As Integer = -1
        Dim found As Boolean

        ' EditMode 0 triggers Edit, so a destination that is already editing or adding keeps its
        ' mode and pending values.
        If destination.EditMode = 0 Then
            destination.Edit()
        End If
        fs = destination.GFields
        sfs = source.GFields
        ' Source fields are walked by ordinal from 0 to Count minus 1, so a source with no fields
        ' copies nothing.
        For i = 0 To sfs.Count - 1
            Try
                ' Names are matched through the destination indexer; an exception here just marks
                ' the field as absent and the loop goes on.
                gf = fs(sfs(i).Name)
                found = True
            Catch ex As Exception
                found = False
            End Try
            If found = True Then
                fieldtype = sfs(i).Type
                ' With copygeometries False, a gdbSpatial field gives Not True, which is False, so
                ' it is skipped, while a non-geometry field gives True and is copied; with
                ' copygeometries True every matched field is copied.
                If copygeometries Or Not (fieldtype = FieldTypeConstants.gdbSpatial Or fieldtype = FieldTypeConstants.gdbGraphic) Then
                    sf = sfs(i)
                    gf.Value = sf.Value
                End If
                ' Both fields are processed on every matched iteration, whether or not a value was
                ' copied.
                NOReleaseComObject(sf)
                NOReleaseComObject(gf)
            End If
        Next
        ' After the loop the last field references and both collections go through
        ' NOReleaseComObject.
        NOReleaseComObject(sf)
        NOReleaseComObject(gf)
        NOReleaseComObject(sfs)
        NOReleaseComObject(fs)
    End Sub
    ''' <summary>
    ''' Returns the feature class name: the SourceTable of the first field, or, when that is empty
    ''' or reading it fails, the Name value of the ExtendedPropertySet extension.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function FeatureClass(ByVal rset As GRecordset) As String
        Dim returnValue As String = ""
        Dim extProps As ExtendedPropertySet

        ' The extension is fetched outside the Try, so an error from GetExtension reaches the
        ' caller.
        extProps = DirectCast(rset.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)

        Try
            ' A recordset with no fields skips this block and leaves returnValue empty, which
            ' sends it to the fallback below.
            If rset.GFields.Count > 0 Then
                Dim gfields As GFields = rset.GFields
                returnValue = gfields(0).SourceTable
                NOReleaseComObject(gfields)
            End If
        Catch ex As Exception
            returnValue = ""
        End Try

        ' The fallback runs for an empty SourceTable as well as after an exception, since both
        ' leave returnValue as "".
        If returnValue = "" Then
            returnValue = CStr(extProps.GetValue("Name"))
        End If
        NOReleaseComObject(extProps)
        Return returnValue
    End Function

    ''' <summary>
    ''' Builds a CoordSystem object from the coordinate-system recordset attached to the primary
    ''' geometry field. Nothing here is wrapped in a Try, so any failure reaches the caller.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function CoordSystem(ByVal rs As GRecordset) As PCSS.CoordSystem
        Dim returnValue As PCSS.CoordSystem
        Dim coordSystemRS As GRecordset
        returnValue = New PCSS.CoordSystem
        ' The CoordSystem extension of the primary geometry field is cast to a GRecordset;
        ' DirectCast throws if it is some other type.
        coordSystemRS = DirectCast(rs.GFields.Item(rs.PrimaryGeometryFieldName).GetExtension("CoordSystem"), GRecordset)

        ' Convert the record values of the coordinate system recordset into
        ' an array suitable for passing to the coordinate system method:
        Dim rowValues(coordSystemRS.GFields.Count - 1) As Object
        ' The array holds one slot per column, so a recordset with 10 fields fills positions 0 to
        ' 9 from the current row.
        Dim columnNumber As Integer
        For columnNumber = 0 To coordSystemRS.GFields.Count - 1
            rowValues(columnNumber) = coordSystemRS.GFields.Item(columnNumber).Value
        Next

        ' Load it into the coordinate system object:
        returnValue.LoadFromGCoordSystemTableRowFormat(rowValues)
        ' Only the coordinate-system recordset is processed here; the new CoordSystem goes to the
        ' caller.
        NOReleaseComObject(coordSystemRS)
        Return returnValue
    End Function
#End Region
#Region "GeoMedia.Application"
    ''' <summary>
    ''' Refreshes the Active Mapview in the active GeoMedia.Window;
    ''' </summary>
    ''' <param name="app"></param>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Sub RefreshActiveMapView(ByVal app As GeoMedia.Application)
        ' The active window must be a MapWindow: CType throws InvalidCastException for any other
        ' window, where GetMapView tests with TypeOf instead.
        Dim mapView As MapviewLib.GMMapView
        Dim activeWindow As GeoMedia.MapWindow

        activeWindow = CType(app.ActiveWindow, GeoMedia.MapWindow)
        mapView = CType(activeWindow.MapView, MapviewLib.GMMapView)
        ' Refresh redraws the view; the view and window are then passed to NOReleaseComObject.
        mapView.Refresh()

        NOReleaseComObject(mapView)
        NOReleaseComObject(activeWindow)
        ' Set object variables to nothing.
        mapView = Nothing
        activeWindow = Nothing
    End Sub
    ''' <summary>
    ''' Gets a mapview of the active windows. Gets the first mapview if there is no active mapview.
    ''' </summary>
    ''' <param name="application"></param>
    ''' <returns></returns>
    ''' <remarks>The caller is responsible for disposing the returned object</remarks>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetMapView(ByVal application As GeoMedia.Application) As MapviewLib.GMMapView
        ' Returns the map view of the active window when that window is a MapWindow; otherwise the
        ' result is Nothing.
        Dim activeWindow As Object
        Dim mapView As MapviewLib.GMMapView = Nothing

        activeWindow = application.ActiveWindow
        ' TypeOf is also False when there is no active window, so Nothing comes back in that case.
        If TypeOf activeWindow Is GeoMedia.MapWindow Then
            mapView = CType(CType(activeWindow, GeoMedia.MapWindow).MapView, MapviewLib.GMMapView)
        End If

        ' Only the window reference is processed here; the map view goes to the caller.
        If activeWindow IsNot Nothing Then
            NOReleaseComObject(activeWindow)
            activeWindow = Nothing
        End If
        Return mapView
    End Function
    ''' <summary>
    ''' Returns the query folder of the application's document; CType throws if Document is not a
    ''' GeoMedia.Document.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetQueryFolder(ByVal application As GeoMedia.Application) As PDBPipe.QueryFolder
        Dim queryFolder As PDBPipe.QueryFolder
        Dim geoDoc As GeoMedia.Document

        geoDoc = CType(application.Document, GeoMedia.Document)
        ' The query folder is read before the document is processed, and it is returned to the
        ' caller without being released.
        queryFolder = geoDoc.QueryFolder

        If geoDoc IsNot Nothing Then
            NOReleaseComObject(geoDoc)
            geoDoc = Nothing
        End If
        Return queryFolder
    End Function
    ''' <summary>
    ''' Returns the document's current coordinate system from its CoordSystemsMgr. The manager and
    ''' document are processed here; the CoordSystem goes to the caller.
    ''' </summary>
    <CLSCompliant(False)>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetCoordSystem(ByVal application As GeoMedia.Application) As PCSS.CoordSystem
        Dim coordSystemsmgr As PCSS.CoordSystemsMgr
        Dim geoDoc As GeoMedia.Document

        geoDoc = CType(application.Document, GeoMedia.Document)
        coordSystemsmgr = geoDoc.CoordSystemsMgr
        Dim returnValue As PCSS.CoordSystem
        ' The CoordSystem is read from the manager before either the manager or the document is
        ' passed to NOReleaseComObject.
        returnValue = coordSystemsmgr.CoordSystem
        NOReleaseComObject(coordSystemsmgr)
        NOReleaseComObject(geoDoc)
        Return returnValue
    End Function
    ''' <summary>
    ''' Looks up a named query in the folder and returns its recordset. With no Try, an unknown name
    ''' ends in an exception for the caller.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> _
    Public Function GetQueryRs(ByVal qryFolder As PDBPipe.QueryFolder, ByVal queryName As String) As GRecordset
        Dim rs As GRecordset = Nothing
        Dim qrys As PDBPipe.Queries = qryFolder.Queries
        Dim qry As PDBPipe.Query = qrys(queryName)
        ' The recordset is read before the query is processed, so the caller gets a live reference
        ' to it.
        rs = qry.Recordset
        If qry IsNot Nothing Then
            ' The query goes through NOFinalReleaseComObject and the Queries collection through
            ' NOReleaseComObject, and the recordset is handed back as is.
            NOFinalReleaseComObject(qry)
            qry = Nothing
        End If
        If qrys IsNot Nothing Then
            NOReleaseComObject(qrys)
            qrys = Nothing
        End If
        Return rs
    End Function
#End Region
End Module
