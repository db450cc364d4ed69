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
    ''' <remarks>this throws a UnknownTypeException if the classes within the stream do not match these in this subject. use the class without too many expections</remarks>
    Friend Shared Function deserializeObject(ByVal s As IO.Stream) As Transaction.payLoad
        Try
            Dim bf As BinaryFormatter = New BinaryFormatter()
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


End Class
