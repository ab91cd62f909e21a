' Stand-in for the Access (Jet) OLE DB provider, for running here on SQLite.
' Parameters are bound by position; the names are kept only for the callers.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' The OleDbType values the library uses, with the numbers of the OLE DB types.
    ''' </summary>
    Public Enum OleDbType
        [Integer] = 3
        [Date] = 7
        [Boolean] = 11
        VarChar = 200
        VarWChar = 202
    End Enum

    Public NotInheritable Class OleDbParameter
        Inherits DbParameter

        Private oleDbTypeValue As OleDbType = OleDbType.VarWChar
        ' False until a type is given; the type then follows the value, as with AddWithValue.
        Private typeIsSet As Boolean
        Private directionValue As ParameterDirection = ParameterDirection.Input
        Private isNullableValue As Boolean
        Private parameterNameValue As String = ""
        Private sizeValue As Integer
        Private sourceColumnValue As String = ""
        Private sourceColumnNullMappingValue As Boolean
        Private sourceVersionValue As DataRowVersion = DataRowVersion.Current
        Private valueValue As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            valueValue = value
        End Sub

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
            ParameterName = name
            OleDbType = dataType
        End Sub

        ''' <summary>
        ''' Until a type is set, this gives VarWChar and DbType gives String whatever Value holds,
        ''' where System.Data.OleDb infers both from Value, e.g. Integer for an Int32.
        ''' </summary>
        Public Property OleDbType As OleDbType
            Get
                Return oleDbTypeValue
            End Get
            Set(ByVal value As OleDbType)
                oleDbTypeValue = value
                typeIsSet = True
            End Set
        End Property

        Public Overrides Property DbType As DbType
            Get
                Select Case oleDbTypeValue
                    Case OleDbType.Integer
                        Return DbType.Int32
                    Case OleDbType.Date
                        Return DbType.DateTime
                    Case OleDbType.Boolean
                        Return DbType.Boolean
                    Case OleDbType.VarChar
                        Return DbType.AnsiString
                    Case Else
                        Return DbType.String
                End Select
            End Get
            Set(ByVal value As DbType)
                Select Case value
                    Case DbType.Int32
                        OleDbType = OleDbType.Integer
                    ' Date and DateTime both become OleDbType.Date here, where System.Data.OleDb
                    ' gives DBDate and DBTimeStamp.
                    Case DbType.Date, DbType.DateTime
                        OleDbType = OleDbType.Date
                    Case DbType.Boolean
                        OleDbType = OleDbType.Boolean
                    Case DbType.AnsiString
                        OleDbType = OleDbType.VarChar
                    Case DbType.String
                        OleDbType = OleDbType.VarWChar
                    Case Else
                        ' System.Data.OleDb maps most other DbType values instead of throwing,
                        ' e.g. Int64 to BigInt.
                        Throw New NotSupportedException("The Jet stand-in has no OleDbType for DbType " & value.ToString() & ".")
                End Select
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            oleDbTypeValue = OleDbType.VarWChar
            typeIsSet = False
        End Sub

        Public Overrides Property Direction As ParameterDirection
            Get
                Return directionValue
            End Get
            Set(ByVal value As ParameterDirection)
                ' Any value is kept here; System.Data.OleDb throws ArgumentOutOfRangeException for
                ' one outside ParameterDirection.
                directionValue = value
            End Set
        End Property

        Public Overrides Property IsNullable As Boolean
            Get
                Return isNullableValue
            End Get
            Set(ByVal value As Boolean)
                isNullableValue = value
            End Set
        End Property

        Public Overrides Property ParameterName As String
            Get
                Return parameterNameValue
            End Get
            Set(ByVal value As String)
                parameterNameValue = If(value, "")
            End Set
        End Property

        Public Overrides Property Size As Integer
            Get
                Return sizeValue
            End Get
            Set(ByVal value As Integer)
                ' Any size is kept here; System.Data.OleDb throws ArgumentException for a size
                ' below -1.
                sizeValue = value
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return sourceColumnValue
            End Get
            Set(ByVal value As String)
                sourceColumnValue = If(value, "")
            End Set
        End Property

        Public Overrides Property SourceColumnNullMapping As Boolean
            Get
                Return sourceColumnNullMappingValue
            End Get
            Set(ByVal value As Boolean)
                sourceColumnNullMappingValue = value
            End Set
        End Property

        Public Overrides Property SourceVersion As DataRowVersion
            Get
                Return sourceVersionValue
            End Get
            Set(ByVal value As DataRowVersion)
                sourceVersionValue = value
            End Set
        End Property

        Public Overrides Property Value As Object
            Get
                Return valueValue
            End Get
            Set(ByVal value As Object)
                valueValue = value
            End Set
        End Property

        ''' <summary>
        ''' An unnamed SQLite parameter with the same value, converted to the OleDbType when one was
        ''' given. Nothing binds as NULL, like DBNull.
        ''' </summary>
        Friend Function ToSqliteParameter() As SqliteParameter
            Dim boundValue As Object = If(valueValue, DBNull.Value)
            If typeIsSet Then
                Return New SqliteParameter(DbType, boundValue)
            End If
            Dim parameter As New SqliteParameter()
            parameter.Value = boundValue
            Return parameter
        End Function

    End Class

    Public NotInheritable Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly items As New List(Of OleDbParameter)()

        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType))
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

        ''' <summary>
        ''' Only Nothing is refused here; System.Data.OleDb also throws ArgumentException for a
        ''' parameter already in a collection and names an unnamed one Parameter1, Parameter2 and so
        ''' on.
        ''' </summary>
        Public Overloads Function Add(ByVal value As OleDbParameter) As OleDbParameter
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            items.Add(value)
            Return value
        End Function

        Public Overloads Overrides Function Add(ByVal value As Object) As Integer
            Add(CType(value, OleDbParameter))
            Return items.Count - 1
        End Function

        Default Public Shadows Property Item(ByVal index As Integer) As OleDbParameter
            Get
                Return items(index)
            End Get
            Set(ByVal value As OleDbParameter)
                items(index) = value
            End Set
        End Property

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return CType(items, ICollection).SyncRoot
            End Get
        End Property

        Public Overrides Sub AddRange(ByVal values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        Public Overrides Sub Clear()
            items.Clear()
        End Sub

        Public Overloads Overrides Function Contains(ByVal value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overloads Overrides Function Contains(ByVal value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return items.GetEnumerator()
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal index As Integer) As DbParameter
            Return items(index)
        End Function

        Protected Overloads Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
            Dim index As Integer = IndexOf(parameterName)
            If index < 0 Then
                Throw New IndexOutOfRangeException("No parameter named '" & parameterName & "'.")
            End If
            Return items(index)
        End Function

        Public Overloads Overrides Function IndexOf(ByVal value As Object) As Integer
            Return items.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function IndexOf(ByVal parameterName As String) As Integer
            Return items.FindIndex(Function(parameter) String.Equals(parameter.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            items.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(ByVal value As Object)
            ' A parameter not in the list is ignored here; System.Data.OleDb throws
            ' ArgumentException.
            items.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal index As Integer)
            items.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(ByVal parameterName As String)
            ' An unknown name gives index -1, so List.RemoveAt throws ArgumentOutOfRangeException,
            ' where System.Data.OleDb throws IndexOutOfRangeException.
            items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
            items(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
            ' An unknown name ends in ArgumentOutOfRangeException here, not
            ' IndexOutOfRangeException as in System.Data.OleDb.
            items(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub

    End Class

End Namespace
