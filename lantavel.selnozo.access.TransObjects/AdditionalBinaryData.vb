''' <summary>
''' Holds a byte array of additional data together with its owner's public key.
''' </summary>
Public Class AdditionalBinaryData
    Public OwnerPublicKey As Byte()
    Public AdditionalData As Byte()
End Class
