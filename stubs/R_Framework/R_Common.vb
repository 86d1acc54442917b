' Stand-in for the maker's framework, namespace R_Common (the real assembly is not available).
' Written from the callers only: R_Exception collects errors and throws them together, R_Error is one
' collected error, R_LoggerBase writes log lines to System.Diagnostics.Trace (and to Console.Error when
' no trace listener is configured), R_NameValue is a name/value pair (HTTP headers), R_Utility maps a
' DataTable onto a list of objects by column name, hashes passwords and looks error messages up by code.
Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Namespace R_Common

    ''' <summary>One collected error: its number (code) and its description.</summary>
    <Serializable>
    Public Class R_Error
        Public Property ErrNo As String
        Public Property ErrDescp As String

        Public Sub New()
        End Sub

        Public Sub New(pcErrNo As String, pcErrDescp As String)
            ErrNo = pcErrNo
            ErrDescp = pcErrDescp
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", ErrNo, ErrDescp)
        End Function
    End Class

    ''' <summary>
    ''' Error accumulator: Add collects errors (an added R_Exception gives up its own errors),
    ''' ThrowExceptionIfErrors throws this object when anything was collected. Message lists the
    ''' errors as "ErrNo - ErrDescp", one a line.
    ''' </summary>
    <Serializable>
    Public Class R_Exception
        Inherits Exception

        Private ReadOnly _oErrorList As New List(Of R_Error)

        Public Sub New()
            MyBase.New()
        End Sub

        Public ReadOnly Property ErrorList As List(Of R_Error)
            Get
                Return _oErrorList
            End Get
        End Property

        Public ReadOnly Property Haserror As Boolean
            Get
                Return _oErrorList.Count > 0
            End Get
        End Property

        Public Function GetErrorList() As List(Of R_Error)
            Return _oErrorList
        End Function

        Public Sub Add(pcErrNo As String, pcErrDescription As String)
            _oErrorList.Add(New R_Error(pcErrNo, pcErrDescription))
        End Sub

        Public Sub Add(poError As R_Error)
            If poError Is Nothing Then Return
            _oErrorList.Add(poError)
        End Sub

        Public Sub Add(poException As R_Exception)
            If poException Is Nothing Then Return
            If Object.ReferenceEquals(poException, Me) Then Return
            _oErrorList.AddRange(poException.ErrorList)
        End Sub

        Public Sub Add(poException As Exception)
            Dim loInner As Exception

            If poException Is Nothing Then Return
            If TypeOf poException Is R_Exception Then
                Add(DirectCast(poException, R_Exception))
                Return
            End If
            ' A late-bound call (TargetInvocationException) or an AggregateException wraps the real one.
            loInner = poException
            If TypeOf loInner Is TargetInvocationException AndAlso loInner.InnerException IsNot Nothing Then
                loInner = loInner.InnerException
            End If
            If TypeOf loInner Is AggregateException AndAlso loInner.InnerException IsNot Nothing Then
                loInner = DirectCast(loInner, AggregateException).Flatten().InnerException
            End If
            If TypeOf loInner Is R_Exception Then
                Add(DirectCast(loInner, R_Exception))
                Return
            End If
            _oErrorList.Add(New R_Error(loInner.GetType().Name, loInner.Message))
        End Sub

        Public Sub ThrowExceptionIfErrors()
            If Haserror Then
                Throw Me
            End If
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                If _oErrorList.Count = 0 Then
                    Return MyBase.Message
                End If
                Return String.Join(Environment.NewLine, _oErrorList.Select(Function(e) e.ToString()))
            End Get
        End Property
    End Class

    ''' <summary>Logger of one owning type: Debug / Info / Error lines with time, level and type name.</summary>
    Public Class R_LoggerBase
        Private ReadOnly _cTypeName As String

        Public Sub New(poType As Type)
            _cTypeName = If(poType Is Nothing, "", poType.FullName)
        End Sub

        Public Sub Debug(poMessage As Object)
            _Write("DEBUG", poMessage)
        End Sub

        Public Sub Info(poMessage As Object)
            _Write("INFO", poMessage)
        End Sub

        Public Sub [Error](poMessage As Object)
            _Write("ERROR", poMessage)
        End Sub

        Private Sub _Write(pcLevel As String, poMessage As Object)
            Dim lcLine As String
            Dim llOnlyDefault As Boolean

            lcLine = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} - {3}", Date.Now, pcLevel, _cTypeName,
                                   If(poMessage Is Nothing, "", poMessage.ToString()))
            Trace.WriteLine(lcLine)
            ' Mono's DefaultTraceListener prints nothing unless configured; then stderr carries the line.
            llOnlyDefault = Trace.Listeners.Cast(Of TraceListener)().All(Function(l) TypeOf l Is DefaultTraceListener)
            If llOnlyDefault Then
                Console.Error.WriteLine(lcLine)
            End If
        End Sub
    End Class

    ''' <summary>Name/value pair (HTTP header list of R_APIUtility).</summary>
    Public Class R_NameValue
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class R_Utility

        ''' <summary>
        ''' Maps the rows of a DataTable onto new T objects: each column fills the public writable
        ''' property of the same name (case-insensitive), converted to the property's type. A scalar T
        ''' (String, numbers, Boolean, Date) takes the first column. Nothing gives an empty list.
        ''' </summary>
        Public Shared Function R_ConvertTo(Of T)(poTable As DataTable) As List(Of T)
            Dim loResult As New List(Of T)
            Dim loType As Type = GetType(T)
            Dim loMap As New List(Of KeyValuePair(Of DataColumn, PropertyInfo))
            Dim loProp As PropertyInfo
            Dim loItem As Object

            If poTable Is Nothing Then Return loResult

            If IsScalarType(loType) Then
                For Each loRow As DataRow In poTable.Rows
                    If poTable.Columns.Count = 0 Then Exit For
                    loResult.Add(CType(ConvertValue(loRow(0), loType), T))
                Next
                Return loResult
            End If

            For Each loCol As DataColumn In poTable.Columns
                loProp = loType.GetProperty(loCol.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If loProp IsNot Nothing AndAlso loProp.CanWrite AndAlso loProp.GetIndexParameters().Length = 0 Then
                    loMap.Add(New KeyValuePair(Of DataColumn, PropertyInfo)(loCol, loProp))
                End If
            Next

            For Each loRow As DataRow In poTable.Rows
                loItem = Activator.CreateInstance(loType)
                For Each loPair In loMap
                    Try
                        loPair.Value.SetValue(loItem, ConvertValue(loRow(loPair.Key), loPair.Value.PropertyType), Nothing)
                    Catch ex As Exception
                        Throw New InvalidCastException(String.Format("Column {0} (value '{1}') cannot fill {2}.{3} As {4}: {5}",
                            loPair.Key.ColumnName, loRow(loPair.Key), loType.Name, loPair.Value.Name, loPair.Value.PropertyType.Name, ex.Message), ex)
                    End Try
                Next
                loResult.Add(CType(loItem, T))
            Next
            Return loResult
        End Function

        Friend Shared Function IsScalarType(poType As Type) As Boolean
            Dim loType As Type = If(Nullable.GetUnderlyingType(poType), poType)
            Return loType.IsPrimitive OrElse loType.IsEnum OrElse loType Is GetType(String) OrElse loType Is GetType(Decimal) OrElse
                   loType Is GetType(Date) OrElse loType Is GetType(DateTimeOffset) OrElse loType Is GetType(Guid) OrElse
                   loType Is GetType(TimeSpan) OrElse loType Is GetType(Byte())
        End Function

        ''' <summary>
        ''' Converts a database value to a .NET type: DBNull/Nothing give the type's default, "1"/"0"
        ''' and "true"/"false" (and Y/N) give Booleans, text gives numbers and dates (invariant culture).
        ''' </summary>
        Public Shared Function ConvertValue(poValue As Object, poTargetType As Type) As Object
            Dim loType As Type
            Dim lcText As String
            Dim ldDate As Date

            If poValue Is Nothing OrElse TypeOf poValue Is DBNull Then
                If poTargetType.IsValueType AndAlso Nullable.GetUnderlyingType(poTargetType) Is Nothing Then
                    Return Activator.CreateInstance(poTargetType)
                End If
                Return Nothing
            End If

            loType = If(Nullable.GetUnderlyingType(poTargetType), poTargetType)
            If loType Is GetType(Object) OrElse loType.IsInstanceOfType(poValue) Then Return poValue

            If loType Is GetType(String) Then
                If TypeOf poValue Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(poValue, Byte()))
                If TypeOf poValue Is Date Then Return DirectCast(poValue, Date).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                Return Convert.ToString(poValue, CultureInfo.InvariantCulture)
            End If

            If loType Is GetType(Byte()) Then
                If TypeOf poValue Is String Then Return Encoding.UTF8.GetBytes(DirectCast(poValue, String))
                Throw New InvalidCastException("Cannot convert " & poValue.GetType().Name & " to Byte()")
            End If

            lcText = If(TypeOf poValue Is String, DirectCast(poValue, String).Trim(), Nothing)

            If loType Is GetType(Boolean) Then
                If lcText IsNot Nothing Then
                    Select Case lcText.ToUpperInvariant()
                        Case "1", "TRUE", "Y", "YES", "T" : Return True
                        Case "0", "FALSE", "N", "NO", "F", "" : Return False
                    End Select
                    Return Convert.ToDecimal(lcText, CultureInfo.InvariantCulture) <> 0D
                End If
                Return Convert.ToBoolean(poValue, CultureInfo.InvariantCulture)
            End If

            If loType Is GetType(Date) Then
                If lcText IsNot Nothing Then
                    If lcText = "" Then Return Nothing
                    If Date.TryParseExact(lcText, _aDateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, ldDate) Then Return ldDate
                    Return Date.Parse(lcText, CultureInfo.InvariantCulture)
                End If
                Return Convert.ToDateTime(poValue, CultureInfo.InvariantCulture)
            End If

            If loType.IsEnum Then
                If lcText IsNot Nothing Then Return [Enum].Parse(loType, lcText, True)
                Return [Enum].ToObject(loType, poValue)
            End If

            If loType Is GetType(Guid) Then Return New Guid(Convert.ToString(poValue, CultureInfo.InvariantCulture))
            If loType Is GetType(TimeSpan) Then Return TimeSpan.Parse(Convert.ToString(poValue, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)

            If lcText IsNot Nothing AndAlso lcText = "" AndAlso loType.IsValueType Then
                Return Activator.CreateInstance(poTargetType)
            End If
            If TypeOf poValue Is Boolean AndAlso loType.IsPrimitive Then
                poValue = If(DirectCast(poValue, Boolean), 1, 0)
            End If
            If lcText IsNot Nothing AndAlso (loType Is GetType(Integer) OrElse loType Is GetType(Long) OrElse loType Is GetType(Short) OrElse loType Is GetType(Byte)) AndAlso lcText.Contains(".") Then
                ' "12.00" into an integer property.
                Return Convert.ChangeType(Decimal.Parse(lcText, CultureInfo.InvariantCulture), loType, CultureInfo.InvariantCulture)
            End If
            Return Convert.ChangeType(If(lcText, poValue), loType, CultureInfo.InvariantCulture)
        End Function

        Private Shared ReadOnly _aDateFormats As String() = {
            "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss",
            "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ssK", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-dd HH:mm",
            "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMddHHmmss", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss"}

        ''' <summary>
        ''' Password hash of this stand-in: SHA-256 over the UTF-8 bytes of password followed by salt,
        ''' written as 64 upper-case hexadecimal digits. Nothing counts as "".
        ''' </summary>
        Public Shared Function HashPassword(pcPassword As String, pcSalt As String) As String
            Dim laHash As Byte()

            Using loSha As SHA256 = SHA256.Create()
                laHash = loSha.ComputeHash(Encoding.UTF8.GetBytes(If(pcPassword, "") & If(pcSalt, "")))
            End Using
            Return BitConverter.ToString(laHash).Replace("-", "")
        End Function

        ''' <summary>
        ''' The error of a code. The anchors (RSP_xxxResources.Resources_Dummy_Class) hold no text here, so
        ''' the message comes from the stand-in table R_ERROR_MESSAGE(CRESOURCE, CERR_NO, CERR_DESC) of the
        ''' default database: first the row whose CRESOURCE is the anchor's namespace, then any row with
        ''' that CERR_NO; with none, the description is the code itself.
        ''' </summary>
        Public Shared Function R_GetError(poResourceAnchorType As Type, pcErrNo As String) As R_Error
            Dim loDb As New R_BackEnd.R_Db()
            Dim loConn As DbConnection = Nothing
            Dim loTable As DataTable
            Dim lcResource As String

            lcResource = If(poResourceAnchorType Is Nothing, "", If(poResourceAnchorType.Namespace, ""))
            Try
                loConn = loDb.GetConnection()
                loTable = loDb.SqlExecQueryWithValues(
                    "SELECT CERR_DESC FROM R_ERROR_MESSAGE WHERE CERR_NO = {0} " &
                    "ORDER BY CASE WHEN CRESOURCE = {1} THEN 0 ELSE 1 END LIMIT 1",
                    loConn, False, 0, pcErrNo, lcResource)
                If loTable.Rows.Count > 0 AndAlso Not TypeOf loTable.Rows(0)(0) Is DBNull Then
                    Return New R_Error(pcErrNo, loTable.Rows(0)(0).ToString())
                End If
            Catch ex As Exception
                Trace.WriteLine("R_GetError: " & ex.Message)
            Finally
                If loConn IsNot Nothing Then
                    loConn.Close()
                    loConn.Dispose()
                End If
            End Try
            Return New R_Error(pcErrNo, pcErrNo)
        End Function
    End Class

End Namespace
