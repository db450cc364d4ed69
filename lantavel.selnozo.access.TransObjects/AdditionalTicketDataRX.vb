' Fixed-layout ticket record whose owner key sits in a 512-byte marshalled buffer.
' OwnerPublicKeyLength says how many leading bytes are real, and the OwnerPublicKey property
' copies exactly that many in or out.
Imports System.Runtime.InteropServices

Partial Public Class TransDef

    Public Structure AdditionalTicketDataRX
        Public ServerTicketID As Int32
        Public BlobListID As Int32
        Public OwnerPublicKeyLength As Int32

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)> _
        Private _OwnerPublicKey() As Byte

        Public AdditionalDataLength As Int32

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Public AdditionalData() As Byte

        Public Property OwnerPublicKey As Byte()
            Get
                ' Returns a new array trimmed to the length, so a length of 3 gives 3 bytes. A
                ' length of 0 or below yields Nothing.
                If OwnerPublicKeyLength > 0 Then
                    Dim tmpPublicKey(OwnerPublicKeyLength - 1) As Byte
                    Array.Copy(_OwnerPublicKey, 0, tmpPublicKey, 0, OwnerPublicKeyLength)
                    Return tmpPublicKey
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Byte())
                ' value must not be Nothing. A fresh zeroed buffer is allocated each time, so
                ' bytes of an earlier, longer key don't survive.
                OwnerPublicKeyLength = value.Length
                _OwnerPublicKey = New Byte(BCON_PUBKEY_LENGTH - 1) {}
                Array.Copy(value, _OwnerPublicKey, value.Length)
            End Set
        End Property

        ''' <summary>
        ''' Structures can't declare a parameterless constructor, so the unused argument only serves
        ''' to get both arrays allocated.
        ''' </summary>
        Public Sub New(ByVal dummy As Integer)
            _OwnerPublicKey = New Byte(BCON_PUBKEY_LENGTH - 1) {}
            AdditionalData = New Byte(3) {}
        End Sub
    End Structure
End Class
