Namespace HMTLib
    Public Class HMTUtility
        Public Enum OperandEnum
            Add
            Subtract
        End Enum
        ''' <summary>
        ''' Adds or subtracts value2 to or from value1 as unsigned 32-bit numbers, wrapping
        ''' modulo 2^32, so the result always fits back into a UInt32 field.
        ''' </summary>
        Public Shared Function UMath(ByVal operand As OperandEnum, ByVal value1 As UInt32, ByVal value2 As Integer) As UInt32
            Dim lngValue As Long = value2
            If operand = OperandEnum.Subtract Then lngValue = -lngValue
            Return CUInt((value1 + lngValue) And &HFFFFFFFFL)
        End Function
    End Class
End Namespace
