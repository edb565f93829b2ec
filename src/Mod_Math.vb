''' <summary>
''' Small integer helpers that pack bytes into 16-bit words and words into a 32-bit value, shift by
''' multiplying or dividing by powers of two, and test the parity of one decimal digit. LShift and
''' RShift only pick Shift's direction.
''' </summary>
Module Mod_Math

    Enum BitShiftDir
        Left = 1
        Right = 2
    End Enum

    Function MakeInt16(ByVal LoByte As Byte, ByVal HiByte As Byte) As Int16
        Dim X As Long
        Dim Answer As Int16
        X = (HiByte * 256)
        X = X + LoByte
        ' A HiByte of 128 or more gives a negative word, so &HFF and &HFF give -1.
        If X >= 32768 Then X = X - 65536
        Answer = X
        Return Answer
    End Function

    Function MakeUInt16(ByVal LoByte As Byte, ByVal HiByte As Byte) As UInt16
        Dim X As UInt16
        ' Bytes 255 and 255 give 65535, the UInt16 maximum, so the sum cannot overflow.
        X = (HiByte * 256)
        X = X + LoByte
        Return X
    End Function

    Function MakeInt32(ByVal LoWord As Int32, ByVal HiWord As Int32) As Int32
        On Error Resume Next
        ' Either word at 65533 or above returns 0 without combining.
        If LoWord >= 65533 Or HiWord >= 65533 Then 'error prevention
            MakeInt32 = 0
            Exit Function
        End If
        ' HiWord 1 and LoWord 2 give 65538. A HiWord of 32768 or more gives a negative number.
        MakeInt32 = (HiWord << 16) Or (LoWord And &HFFFF)
    End Function

    Function Shift(ByVal lValue As Long, ByVal lBits As Long, ByVal lDir As BitShiftDir) As Long
        If lDir = BitShiftDir.Left Then
            ' Left multiplies, so 3 shifted by 2 gives 12. Right uses integer division, so 13
            ' gives 3. Any other direction returns 0.
            Shift = lValue * 2 ^ lBits
        End If
        If lDir = BitShiftDir.Right Then
            Shift = lValue \ 2 ^ lBits
        End If
    End Function

    Function LShift(ByVal lValue As Long, ByVal lBits As Long) As Long
        LShift = Shift(lValue, lBits, BitShiftDir.Left)
    End Function

    Function RShift(ByVal lValue As Long, ByVal lBits As Long) As Long
        RShift = Shift(lValue, lBits, BitShiftDir.Right)
    End Function

    Function EP(ByVal D As Long) As Boolean
        Dim v1 As String = D.ToString
        ' Numbers of two or more digits test their second-to-last digit, so 1234 gives True. A
        ' single digit tests itself.
        If v1.Length > 1 Then v1 = Mid(v1, v1.Length - 1, 1)
        Return (v1 Mod 2) <> 0
    End Function

End Module
