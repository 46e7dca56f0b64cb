''' <summary>
''' Provides small helpers with no shared state: bit shifts done with powers of two, conversions
''' between Boolean, String and Integer, and a text bar made of "=" characters.
''' </summary>
Module MConversion

    Enum enuEventSinkCommand
        ESCNewMail
        ESCDeleteMail
    End Enum

    Function BitShiftLeft(ByVal dwValue As Integer, ByVal dwBitsLeft As Integer) As Integer

        ' Multiplies in Double and converts with CInt, so 3 shifted by 2 gives 12, and a result
        ' outside the Integer range raises an overflow error.
        BitShiftLeft = CInt(dwValue * (2 ^ (dwBitsLeft)))

    End Function

    Function BitShiftRight(ByVal dwValue As Integer, ByVal dwBitsRight As Integer) As Integer

        ' Uses integer division, so 13 shifted right by 2 gives 3.
        BitShiftRight = CInt(dwValue \ (2 ^ (dwBitsRight)))

    End Function


    Function Bool2Str(ByRef bIn As Boolean) As String

        If bIn Then
            ' Assigning a Boolean to the String result yields "True" or "False".
            Bool2Str = True
        Else
            Bool2Str = False
        End If

    End Function

    Function Str2Bool(ByRef strIn As String) As Boolean

        Str2Bool = CBool(strIn)

    End Function

    Function Bool2Long(ByRef bIn As Boolean) As Integer

        If bIn Then
            Bool2Long = 1
        Else
            Bool2Long = 0
        End If

    End Function

    Function Long2Bool(ByRef lIn As Integer) As Boolean

        ' Any nonzero value counts as True.
        If lIn Then
            Long2Bool = True
        Else
            Long2Bool = False
        End If

    End Function

    Public Function fncFormatBar(ByRef dblValue As Double) As String

        Dim iValue As Integer
        Dim strTmp As String

        ' One "=" per 5 units, with CInt rounding half to even: 12 gives 2, and 12.5 also gives 2;
        ' a negative value makes the String constructor throw.
        iValue = CInt(dblValue / 5)

        strTmp = New String("="c, iValue)

        fncFormatBar = strTmp

    End Function
End Module
