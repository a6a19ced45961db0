' Stand-in for the maker's library RenleTro.Data (not available): the shared helpers of
' SqlConnectionManager that GalaxyTrackData, DatabasePurgeManager and (through
' SqlCeConnectionManager, in RenleTro.Data.SqlCe.vb) TagObservationStore call. They read column
' values that may be DBNull, make typed SqlParameters, and write values as SQL literals.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization

Namespace RenleTro.Data

    Public Class SqlConnectionManager

#Region " Reading values (DBNull or Nothing gives the default) "

        Public Shared Function GetStringValue(ByVal Value As Object, Optional ByVal DefaultValue As String = Nothing, Optional ByVal TrimValue As Boolean = False) As String
            If IsNothingOrDBNull(Value) Then Return DefaultValue
            Dim s As String = Convert.ToString(Value, CultureInfo.InvariantCulture)
            Return If(TrimValue, s.Trim(), s)
        End Function

        Public Shared Function GetIntegerValue(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
            If IsNothingOrDBNull(Value) Then Return DefaultValue
            Return Convert.ToInt32(Value, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetDateValue(ByVal Value As Object, ByVal DefaultValue As DateTime) As DateTime
            If IsNothingOrDBNull(Value) Then Return DefaultValue
            Return Convert.ToDateTime(Value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsNothingOrDBNull(ByVal Value As Object) As Boolean
            Return Value Is Nothing OrElse Convert.IsDBNull(Value)
        End Function

#End Region

#Region " Parameters "

        ''' <summary>
        ''' An nvarchar parameter of Size, cut to Size. Nothing becomes DBNull when Nullable, else "".
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As String, ByVal Size As Integer, Optional ByVal Nullable As Boolean = False) As SqlParameter
            Dim p As New SqlParameter(Name, SqlDbType.NVarChar, Size)
            If Value Is Nothing Then
                p.Value = If(Nullable, CObj(DBNull.Value), String.Empty)
            Else
                p.Value = If(Value.Length > Size, Value.Substring(0, Size), Value)
            End If
            Return p
        End Function

        ''' <summary>
        ''' A parameter typed from Value. SqlClient has no unsigned types, so UShort goes as int
        ''' and UInteger and ULong as bigint; a Char goes as nchar(1).
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Object) As SqlParameter
            If TypeOf Value Is UShort Then
                Value = CInt(Value)
            ElseIf TypeOf Value Is UInteger OrElse TypeOf Value Is ULong Then
                Value = CLng(Value)
            ElseIf TypeOf Value Is Char Then
                Return New SqlParameter(Name, SqlDbType.NChar, 1) With {.Value = CStr(Value)}
            End If
            Return New SqlParameter(Name, If(Value, DBNull.Value))
        End Function

#End Region

#Region " SQL literals "

        ''' <summary>A quoted string literal cut to Length; Nothing gives NULL when Nullable, else ''.</summary>
        Public Shared Function AsValueString(ByVal Value As String, ByVal Length As Integer, ByVal Nullable As Boolean) As String
            If Value IsNot Nothing AndAlso Value.Length > Length Then Value = Value.Substring(0, Length)
            Return Quote(Value, Nullable)
        End Function

        ''' <summary>A quoted date literal written with Format.</summary>
        Public Shared Function AsValueString(ByVal Value As DateTime, ByVal Format As String, ByVal Nullable As Boolean) As String
            Return Quote(Value.ToString(Format, CultureInfo.InvariantCulture), Nullable)
        End Function

        Public Shared Function AsValueString(ByVal Value As Char, ByVal Nullable As Boolean) As String
            Return Quote(CStr(Value), Nullable)
        End Function

        Public Shared Function AsValueString(ByVal Value As Integer) As String
            Return Value.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Quote(ByVal Value As String, ByVal Nullable As Boolean) As String
            If Value Is Nothing Then Return If(Nullable, "NULL", "''")
            Return "'" & Value.Replace("'", "''") & "'"
        End Function

#End Region

    End Class

End Namespace
