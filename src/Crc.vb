Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Public Class Crc

    Public Function CRC32(ByVal byteArr() As Byte) As String
        ' -1 sets all 32 bits, the CRC-32 starting value.
        Dim crc As Integer = -1  'Initialise the CRC value
        For idx As Integer = byteArr.GetLowerBound(0) To _
          byteArr.GetUpperBound(0)  'The main loop
            Call CRCUpdate(crc, byteArr(idx)) 'Update the CRC value
        Next
        crc = Not crc 'Inverse the CRC value
        'Convert CRC value to a hex string
        Dim strCRC32 As String = Hex$(crc)
        ' Hex$ drops leading zeros.
        strCRC32 = strCRC32.PadLeft(8, "0"c)  'Pad the string if necessary
        Return strCRC32
    End Function 'CRC32

    Public Function CRC32File(ByVal strFile As String) As String
        Dim fs As FileStream
        Try
            fs = New FileStream(strFile, FileMode.Open, _
              FileAccess.Read, FileShare.ReadWrite)
        Catch
            ' Open failures return no checksum, which no file's checksum matches.
            Return ""
        End Try
        Dim byteArr() As Byte
        Try
            ReDim byteArr(CInt(fs.Length) - 1)  'The file size
            fs.Read(byteArr, 0, CInt(fs.Length))      'Read file into a byte array
        Finally
            fs.Close()  'Close the file
        End Try
        fs = Nothing  'Free the FileStream object
        Return CRC32(byteArr)
    End Function 'CRC32File

    'An auxiliary function for doing the CRC calculation
    Private Function RightShift(ByVal intValue As Integer) _
      As Integer
        ' Clearing bit 0 makes \ exact for negatives; masking bit 31 then yields a logical shift.
        Dim intTemp As Integer = intValue And &HFFFFFFFE
        intTemp = intTemp \ 2
        intTemp = intTemp And &H7FFFFFFF
        Return intTemp
    End Function 'RightShift

    'An auxiliary void used to update the CRC
    Private Sub CRCUpdate(ByRef intCRC As Integer, _
      ByVal byteCurrent As Byte)
        Dim inti As Byte
        ' The byte changes only the low 8 bits.
        intCRC = intCRC Xor byteCurrent
        For inti = 0 To 7  'Do the main CRC calculation
            If (intCRC And &H1) = 0 Then
                intCRC = RightShift(intCRC)
            Else
                ' Reflected CRC-32 polynomial, applied when the bit shifted out was 1.
                intCRC = RightShift(intCRC) Xor &HEDB88320
            End If
        Next
    End Sub 'CRCUpdate
End Class 'Crc
