''' <summary>
''' Contract for objects that render a serialized typed value string for a given integer view level.
''' </summary>
Public Interface CDSSerializedTypedValue
  Function GetSerializedTypedValue(ByVal iViewLevel As Integer) As String
End Interface
