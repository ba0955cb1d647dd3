''' <summary>
''' Common source for upload bodies: a total length, successive byte blocks from GetBytes, and Clear
''' to reset.
''' </summary>
Public Interface IUploadHelper
    ReadOnly Property DataLength As Long
    Function GetBytes() As Byte()
    Sub Clear()
End Interface
