' Shared numeric constants: a double scale factor, integer codes 0 through 17, and a decimal
' default limit. Several codes repeat values under other names, and the same holds for every
' Code*Alt or Code*Second.
Namespace App.[Shared]

Friend Module ProtocolConstants

    Friend Const ScaleFactor As Double = 1.7
    Friend Const Code0 As Integer = 0
    Friend Const Code1 As Integer = 1
    Friend Const Code2 As Integer = 2
    ''' <summary>
    ''' Code1Alt and Code1Second both equal Code1, so a value comparison cannot tell the three
    ''' apart.
    ''' </summary>
    Friend Const Code1Alt As Integer = 1
    Friend Const Code1Second As Integer = 1
    Friend Const Code2Alt As Integer = 2
    Friend Const Code3 As Integer = 3
    Friend Const Code4 As Integer = 4
    Friend Const Code5 As Integer = 5
    Friend Const Code6 As Integer = 6
    Friend Const Code7 As Integer = 7
    Friend Const Code8 As Integer = 8
    Friend Const Code9 As Integer = 9
    Friend Const Code10 As Integer = 10
    Friend Const Code11 As Integer = 11
    Friend Const Code12 As Integer = 12
    Friend Const Code13 As Integer = 13
    Friend Const Code14 As Integer = 14
    Friend Const Code15 As Integer = 15
    Friend Const Code16 As Integer = 16
    Friend Const Code17 As Integer = 17
    Friend Const DefaultLimit As Decimal = 1500D

End Module
End Namespace
