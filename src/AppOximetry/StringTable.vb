Namespace Global.Localization

    ''' <summary>
    ''' Holds the resource strings as one byte array, transformed once when the class is first
    ''' used. Each string is cut out and cached on first request.
    ''' </summary>
    <Global.System.Runtime.InteropServices.StructLayout(Global.System.Runtime.InteropServices.LayoutKind.Auto, CharSet:=Global.System.Runtime.InteropServices.CharSet.Auto)>
    Friend NotInheritable Class StringTable

        ''' <summary>
        ''' Filled and transformed by the shared constructor; the GetString functions read byte
        ''' ranges from it.
        ''' </summary>
        Friend Shared encodedData As Byte()

        ''' <summary>
        ''' One slot per GetString function; Nothing means not yet decoded.
        ''' </summary>
        Friend Shared cachedStrings As String()

        ''' <summary>
        ''' Reads length bytes at offset as UTF-8 and caches the result at index.
        ''' </summary>
        Private Shared Function Decode(ByVal index As Integer, ByVal offset As Integer, ByVal length As Integer) As String
            Dim value As String = Global.System.Text.Encoding.UTF8.GetString(encodedData, offset, length)
            cachedStrings(index) = value
            Return value
        End Function

        Public Shared Function GetString0() As String
            Return If(cachedStrings(0), Decode(0, 0, 10))
        End Function

        Public Shared Function GetString1() As String
            Return If(cachedStrings(1), Decode(1, 10, 0))
        End Function

        Public Shared Function GetString2() As String
            Return If(cachedStrings(2), Decode(2, 10, 32))
        End Function

        Public Shared Function GetString3() As String
            Return If(cachedStrings(3), Decode(3, 42, 12))
        End Function

        Public Shared Function GetString4() As String
            Return If(cachedStrings(4), Decode(4, 54, 1))
        End Function

        Public Shared Function GetString5() As String
            Return If(cachedStrings(5), Decode(5, 55, 1))
        End Function

        Public Shared Function GetString6() As String
            Return If(cachedStrings(6), Decode(6, 56, 1))
        End Function

        Public Shared Function GetString7() As String
            Return If(cachedStrings(7), Decode(7, 57, 2))
        End Function

        Public Shared Function GetString8() As String
            Return If(cachedStrings(8), Decode(8, 59, 2))
        End Function

        Public Shared Function GetString9() As String
            Return If(cachedStrings(9), Decode(9, 61, 1))
        End Function

        Public Shared Function GetString10() As String
            Return If(cachedStrings(10), Decode(10, 62, 1))
        End Function

        Public Shared Function GetString11() As String
            Return If(cachedStrings(11), Decode(11, 63, 2))
        End Function

        Public Shared Function GetString12() As String
            Return If(cachedStrings(12), Decode(12, 65, 1))
        End Function

        Public Shared Function GetString13() As String
            Return If(cachedStrings(13), Decode(13, 66, 1))
        End Function

        Public Shared Function GetString14() As String
            Return If(cachedStrings(14), Decode(14, 67, 1))
        End Function

        Public Shared Function GetString15() As String
            Return If(cachedStrings(15), Decode(15, 68, 1))
        End Function

        Public Shared Function GetString16() As String
            Return If(cachedStrings(16), Decode(16, 69, 1))
        End Function

        Public Shared Function GetString17() As String
            Return If(cachedStrings(17), Decode(17, 70, 1))
        End Function

        Public Shared Function GetString18() As String
            Return If(cachedStrings(18), Decode(18, 71, 1))
        End Function

        Public Shared Function GetString19() As String
            Return If(cachedStrings(19), Decode(19, 72, 2))
        End Function

        Public Shared Function GetString20() As String
            Return If(cachedStrings(20), Decode(20, 74, 2))
        End Function

        Public Shared Function GetString21() As String
            Return If(cachedStrings(21), Decode(21, 76, 2))
        End Function

        Public Shared Function GetString22() As String
            Return If(cachedStrings(22), Decode(22, 78, 2))
        End Function

        Public Shared Function GetString23() As String
            Return If(cachedStrings(23), Decode(23, 80, 2))
        End Function

        Public Shared Function GetString24() As String
            Return If(cachedStrings(24), Decode(24, 82, 1))
        End Function

        Public Shared Function GetString25() As String
            Return If(cachedStrings(25), Decode(25, 83, 1))
        End Function

        Public Shared Function GetString26() As String
            Return If(cachedStrings(26), Decode(26, 84, 1))
        End Function

        Public Shared Function GetString27() As String
            Return If(cachedStrings(27), Decode(27, 85, 1))
        End Function

        Public Shared Function GetString28() As String
            Return If(cachedStrings(28), Decode(28, 86, 2))
        End Function

        Public Shared Function GetString29() As String
            Return If(cachedStrings(29), Decode(29, 88, 1))
        End Function

        Public Shared Function GetString30() As String
            Return If(cachedStrings(30), Decode(30, 89, 6))
        End Function

        Public Shared Function GetString31() As String
            Return If(cachedStrings(31), Decode(31, 95, 7))
        End Function

        Public Shared Function GetString32() As String
            Return If(cachedStrings(32), Decode(32, 102, 8))
        End Function

        Public Shared Function GetString33() As String
            Return If(cachedStrings(33), Decode(33, 110, 52))
        End Function

        Public Shared Function GetString34() As String
            Return If(cachedStrings(34), Decode(34, 162, 3))
        End Function

        Public Shared Function GetString35() As String
            Return If(cachedStrings(35), Decode(35, 165, 1))
        End Function

        Public Shared Function GetString36() As String
            Return If(cachedStrings(36), Decode(36, 166, 2))
        End Function

        Public Shared Function GetString37() As String
            Return If(cachedStrings(37), Decode(37, 168, 68))
        End Function

        Public Shared Function GetString38() As String
            Return If(cachedStrings(38), Decode(38, 236, 15))
        End Function

        Public Shared Function GetString39() As String
            Return If(cachedStrings(39), Decode(39, 251, 9))
        End Function

        Public Shared Function GetString40() As String
            Return If(cachedStrings(40), Decode(40, 260, 10))
        End Function

        Public Shared Function GetString41() As String
            Return If(cachedStrings(41), Decode(41, 270, 11))
        End Function

        Public Shared Function GetString42() As String
            Return If(cachedStrings(42), Decode(42, 281, 1))
        End Function

        Public Shared Function GetString43() As String
            Return If(cachedStrings(43), Decode(43, 282, 1))
        End Function

        Public Shared Function GetString44() As String
            Return If(cachedStrings(44), Decode(44, 283, 1))
        End Function

        Public Shared Function GetString45() As String
            Return If(cachedStrings(45), Decode(45, 284, 1))
        End Function

        Public Shared Function GetString46() As String
            Return If(cachedStrings(46), Decode(46, 285, 1))
        End Function

        Public Shared Function GetString47() As String
            Return If(cachedStrings(47), Decode(47, 286, 1))
        End Function

        Public Shared Function GetString48() As String
            Return If(cachedStrings(48), Decode(48, 287, 1))
        End Function

        Public Shared Function GetString49() As String
            Return If(cachedStrings(49), Decode(49, 288, 52))
        End Function

        Public Shared Function GetString50() As String
            Return If(cachedStrings(50), Decode(50, 340, 57))
        End Function

        Public Shared Function GetString51() As String
            Return If(cachedStrings(51), Decode(51, 397, 19))
        End Function

        Public Shared Function GetString52() As String
            Return If(cachedStrings(52), Decode(52, 416, 1))
        End Function

        Public Shared Function GetString53() As String
            Return If(cachedStrings(53), Decode(53, 417, 5))
        End Function

        Public Shared Function GetString54() As String
            Return If(cachedStrings(54), Decode(54, 422, 16))
        End Function

        Public Shared Function GetString55() As String
            Return If(cachedStrings(55), Decode(55, 438, 1))
        End Function

        Public Shared Function GetString56() As String
            Return If(cachedStrings(56), Decode(56, 439, 3))
        End Function

        Public Shared Function GetString57() As String
            Return If(cachedStrings(57), Decode(57, 442, 1))
        End Function

        Public Shared Function GetString58() As String
            Return If(cachedStrings(58), Decode(58, 443, 1))
        End Function

        Public Shared Function GetString59() As String
            Return If(cachedStrings(59), Decode(59, 444, 10))
        End Function

        ''' <summary>
        ''' Runs once before any shared member is used, so no GetString call sees untransformed
        ''' bytes. Each byte is XORed with its index XOR 170, low eight bits.
        ''' </summary>
        Shared Sub New()
            cachedStrings = New String(59) {}
            encodedData = New Byte() {
                246, 233, 218, 200, 220, 192, 250, 196, 201, 255, 244, 207, 144, 204, 139, 225, 194, 148, 203, 211, 232, 138, 136, 208,
                138, 203, 243, 196, 208, 229, 230, 229, 199, 178, 251, 226, 187, 231, 223, 239, 214, 217, 202, 240, 214, 254, 192, 220,
                249, 247, 172, 222, 219, 162, 156, 161, 172, 175, 191, 190, 168, 211, 196, 209, 189, 237, 236, 252, 185, 189, 161, 161,
                155, 154, 173, 172, 130, 131, 137, 136, 137, 136, 172, 187, 173, 186, 179, 182, 177, 160, 128, 190, 196, 250, 254, 165,
                191, 167, 187, 172, 195, 197, 159, 185, 163, 183, 181, 178, 203, 205, 128, 164, 174, 186, 148, 188, 176, 184, 168, 181,
                242, 176, 177, 191, 246, 184, 186, 185, 83, 11, 74, 76, 14, 92, 73, 89, 2, 87, 79, 1, 82, 79, 65, 5,
                86, 94, 86, 94, 74, 87, 28, 82, 84, 19, 98, 80, 65, 115, 85, 65, 107, 37, 56, 39, 62, 52, 1, 7,
                86, 107, 101, 33, 116, 98, 103, 106, 104, 127, 113, 119, 121, 63, 113, 104, 97, 103, 48, 115, 115, 55, 125, 123,
                30, 14, 26, 25, 28, 10, 24, 8, 6, 67, 2, 4, 0, 8, 22, 0, 90, 18, 12, 10, 94, 19, 19, 26,
                82, 21, 25, 29, 19, 4, 84, 22, 43, 37, 104, 43, 43, 111, 63, 44, 52, 38, 36, 111, 63, 62, 61, 60,
                23, 22, 60, 61, 1, 23, 20, 48, 63, 32, 35, 14, 5, 39, 27, 103, 132, 223, 208, 221, 241, 255, 217, 193,
                209, 198, 142, 213, 222, 211, 251, 246, 206, 218, 204, 204, 205, 145, 200, 197, 198, 253, 128, 224, 135, 133, 236, 134,
                222, 227, 237, 169, 252, 234, 239, 226, 240, 231, 233, 239, 225, 160, 247, 165, 247, 250, 241, 247, 237, 191, 250, 239,
                247, 226, 229, 244, 248, 244, 237, 181, 135, 158, 155, 157, 206, 141, 137, 205, 215, 211, 192, 142, 148, 199, 210, 213,
                218, 179, 130, 215, 170, 151, 153, 221, 129, 150, 147, 158, 152, 147, 149, 135, 179, 235, 172, 168, 186, 174, 235, 190,
                226, 174, 161, 168, 168, 180, 228, 163, 168, 190, 169, 172, 187, 177, 191, 164, 242, 190, 165, 162, 162, 247, 182, 176,
                10, 30, 24, 9, 65, 93, 12, 27, 18, 3, 104, 91, 8, 94, 93, 92, 67, 22, 117, 116, 19, 91, 88, 29,
                122, 123, 10, 92, 91, 13, 71, 70, 3, 43, 64, 115, 3, 5, 44, 69, 120, 35, 40, 118, 103, 113, 97, 99,
                117, 105, 117, 48, 19, 21, 60, 20, 31, 25, 61, 43, 111, 110, 109, 108, 71, 38, 37, 68, 10, 11
            }
            For i As Integer = 0 To encodedData.Length - 1
                encodedData(i) = CByte(encodedData(i) Xor ((i Xor 170) And &HFF))
            Next
        End Sub
    End Class
End Namespace
