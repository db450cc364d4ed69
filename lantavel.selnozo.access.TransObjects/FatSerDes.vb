Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Friend Class FatSerDes

    ''' <summary>
    ''' this class can handle serialized and deserialized fat-payload transactions. use this to determine if this class is able to handle deserialization on this machine (.net framework version, environment, etc)
    ''' use the class without too many expections
    ''' </summary>
    Friend Shared ReadOnly Property CanDeserializeFatTransactions() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' try to serialize the payload in OSF
    ''' </summary>
    ''' <param name="o">payLoad object</param>
    ''' <param name="s">data serialized to this stream.</param>
    ''' <remarks>use the class without too many expections</remarks>
    Friend Shared Sub serializeObject(ByVal o As Transaction.payLoad, ByVal s As IO.Stream)
        Dim bf As BinaryFormatter = New BinaryFormatter()
        bf.Serialize(s, o)
    End Sub

    ''' <summary>
    ''' try to deserialize a stream or buffer into a payLoad object.
    ''' </summary>
    ''' <param name="s">a stream, which is deserialized back into a payLoad object</param>
    ''' <returns>payLoad object</returns>
    ''' <remarks>this throws a UnknownTypeException if the classes within the stream do not match these in this subject, or are not types of this library, plain values, time zones, arrays or generic collections of them. use the class without too many expections</remarks>
    Friend Shared Function deserializeObject(ByVal s As IO.Stream) As Transaction.payLoad
        Try
            Dim bf As BinaryFormatter = New BinaryFormatter()
            ' The binder refuses every type a payload can't hold before the formatter builds it.
            bf.Binder = New PayloadBinder()
            Return CType(bf.Deserialize(s), Transaction.payLoad)
        Catch ex As Runtime.Serialization.SerializationException
            Throw New UnknownTypeException("Could not deserialize a fat payload object", ex)
        End Try
    End Function

    ''' <summary>
    ''' generic deep copying. use the class without too many expections
    ''' </summary>
    ''' <param name="itm">object to copy</param>
    ''' <returns>newly created object</returns>
    Friend Shared Function Deepcopy(Of T)(ByVal itm As T) As T
        Dim fmt = New BinaryFormatter()
        Dim strm As New IO.MemoryStream
        fmt.Serialize(strm, itm)
        strm.Position = 0
        Return CType(fmt.Deserialize(strm), T)
    End Function

    ''' <summary>
    ''' lets through the types of this library, plain values, time zones, and arrays and System.Collections.Generic types (Nullable too) of them
    ''' </summary>
    Private Class PayloadBinder
        Inherits Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
            If t Is Nothing OrElse Not IsPayloadType(t) Then Throw New Runtime.Serialization.SerializationException("Type not allowed in a payload: " & typeName)
            Return t
        End Function

        Private Shared Function IsPayloadType(t As Type) As Boolean
            If t.IsArray Then Return IsPayloadType(t.GetElementType())
            If t.IsGenericType Then
                Dim def As Type = t.GetGenericTypeDefinition()
                If def.Assembly IsNot GetType(FatSerDes).Assembly AndAlso def.Namespace <> "System.Collections.Generic" AndAlso def IsNot GetType(Nullable(Of )) Then Return False
                Return t.GetGenericArguments().All(AddressOf IsPayloadType)
            End If
            Return t.Assembly Is GetType(FatSerDes).Assembly OrElse t.IsPrimitive OrElse t.IsEnum OrElse
                t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) OrElse
                t Is GetType(TimeZoneInfo) OrElse t.DeclaringType Is GetType(TimeZoneInfo)
        End Function
    End Class

End Class
