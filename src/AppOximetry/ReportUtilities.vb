Imports System.Text
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO
Imports Localization

Module ReportUtilities

#Region " INET Functions "

    Public Structure NativeMessage
        Public Hwnd As Long
        Public Message As Long
        Public WParam As Long
        Public LParam As Long
        Public Time As Long
        Public Point As NativePoint
    End Structure

    Public Structure NativePoint
        Public X As Long
        Public Y As Long
    End Structure

#End Region

    Public Declare Function PeekMessage Lib "user32" Alias "PeekMessageA" (ByVal lpMsg As NativeMessage, ByVal hwnd As Long, ByVal wMsgFilterMin As Long, ByVal wMsgFilterMax As Long, ByVal wRemoveMsg As Long) As Long

    Public Declare Function TranslateMessage Lib "user32" (ByVal lpMsg As NativeMessage) As Long

    Public Declare Function DispatchMessage Lib "user32" Alias "DispatchMessageA" (ByVal lpMsg As NativeMessage) As Long

    Public Sub RunMessageLoop()
        Dim msgExists As Long
        'run this loop while message exists
        msgExists = PeekMessage(_messageBuffer, 0&, 0&, 0&, &H1)
        Do While msgExists
            TranslateMessage(_messageBuffer)
            DispatchMessage(_messageBuffer)
            'get the next message
            msgExists = PeekMessage(_messageBuffer, 0&, 0&, 0&, &H1)
        Loop
    End Sub

    Public _messageBuffer As NativeMessage

    Public Const ReportFormatVersion As Integer = 1

    Public Const ReportUrl As String = "http://203.0.113.10/CaseReport.aspx"

    Public StoragePath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & StringTable.GetString0()

    Public Function ComputeSha1Hash(s As String) As String
        Dim bytes = New UnicodeEncoding().GetBytes(s)

        Dim sha1 = New SHA1Managed()
        Dim hashBytes = sha1.ComputeHash(bytes)

        Return Convert.ToBase64String(hashBytes)
    End Function

    Public Function DeserializeXml(theXMLString As String, theType As Type) As Object
        Dim serializer = New XmlSerializer(theType)


        'allow this subroutine to return a blank object
        Dim newDataObject

        'if there is no XML string, don't bother trying to read it
        'just return the blank data object

        If theXMLString Is Nothing Then
            newDataObject = Nothing
            'otherwise, read the XML string and deserialize the data into our data object variable
        Else
            Dim XMLReader = New StringReader(theXMLString)
            Dim XMLText = New XmlTextReader(XMLReader)
            XMLText.XmlResolver = Nothing
            newDataObject = serializer.Deserialize(XMLText)
            XMLText.Close()
            XMLReader.Close()
        End If

        'return the deserialized data object
        Return newDataObject
    End Function

    Public Function SerializeXml(DataObject As Object) As String


        Dim serializer = New XmlSerializer(DataObject.GetType())

        Dim XMLWriter = New StringWriter()

        serializer.Serialize(XMLWriter, DataObject)

        Dim newXMLString = XMLWriter.ToString()
        XMLWriter.Close()


        Return newXMLString
    End Function

    Public Function DecryptFile(FilePath As String) As String

        '======================================================================================
        'This function reads and decrypts data from an encrypted text file.

        'The single string parameter is:

        'FilePath
        '    text file to be read.

        'Returns a single string read from the text file "FilePath",
        'or Nothing if the file could not be read.

        '======================================================================================

        Dim ResultString As String
        Dim DES As TripleDESCryptoServiceProvider
        Dim UE As New ASCIIEncoding
        Dim FS As System.IO.FileStream
        Dim SR As System.IO.StreamReader
        Dim EncryptedString As String
        Dim DataBytes As Byte()

        ResultString = StringTable.GetString1()

        'set up decryption parameters
        DES = New TripleDESCryptoServiceProvider

        DES.Key = Convert.FromBase64String(StringTable.GetString2())
        DES.IV = Convert.FromBase64String(StringTable.GetString3())
        DES.Padding = PaddingMode.PKCS7

        Try
            'open the file for input
            FS = New System.IO.FileStream(FilePath, System.IO.FileMode.Open)
            SR = New System.IO.StreamReader(FS)

            'read the encrypted string
            EncryptedString = SR.ReadToEnd()

            'close the file
            SR.Close()

            'convert encrypted string to byte array
            DataBytes = Convert.FromBase64String(EncryptedString)

            'decrypt the transaction string 
            DataBytes = (DES.CreateDecryptor.TransformFinalBlock(DataBytes, 0, DataBytes.GetLength(0)))

            'convert the decrypted transaction string to standard ASCII
            ResultString = UE.GetString(DataBytes)

            'finally, knock off any padding characters to return the EXACT text string 
            If ResultString.Length > 0 Then
                While ResultString.Substring(ResultString.Length - 1, 1) = StringTable.GetString4()
                    ResultString = ResultString.Substring(0, ResultString.Length - 1)
                End While
            End If

            Return ResultString

        Catch ex As System.Exception

            Return Nothing

        End Try

    End Function

    Public Sub SaveEncryptedFile(FilePath As String, StringToWrite As String, Optional Encrypt As Boolean = True)

        '======================================================================================
        'This procedure writes a text string to a standard text file.

        'The parameters are:

        'FilePath
        '    file to be written to.
        'StringToWrite
        '    single string to write to the file.
        'Encrypt
        '    True if the file is to be encrypted.
        '    False for an unencrypted file.


        'CAUTION: When encrypting the string to be written
        'to the file, it is padded with null characters to a multiple
        'of 8 characters so that a 3DES stream can be encrypted.

        'CAUTION: When decrypting the text string from the file, all padding
        'must be removed from the resulting string as it is read.

        '======================================================================================

        Dim DES As New TripleDESCryptoServiceProvider
        Dim UE As New ASCIIEncoding
        Dim Buffer As String
        Dim FS As System.IO.FileStream
        Dim SW As StreamWriter
        Dim DataBytes As Byte()
        Dim pad As Integer

        If Encrypt = True Then
            'set up encryption parameters
            DES.Key = Convert.FromBase64String(StringTable.GetString2())
            DES.IV = Convert.FromBase64String(StringTable.GetString3())
            DES.Padding = PaddingMode.PKCS7

            'pad the original transaction to the nearest byte boundry
            'so that DES encryption can take place
            pad = StringToWrite.Length Mod 8
            If pad > 0 Then
                StringToWrite &= New String(ChrW(0), 8 - pad)
            End If
        End If

        Try
            If Encrypt = True Then
                'open the file for output and encrypt the string
                FS = New System.IO.FileStream(FilePath, System.IO.FileMode.Create)
                SW = New System.IO.StreamWriter(FS)

                'initialize the encrypted string
                Buffer = StringTable.GetString1()

                'convert the transaction string to a byte array and encrypt it
                DataBytes = UE.GetBytes(StringToWrite)
                DataBytes = (DES.CreateEncryptor.TransformFinalBlock(DataBytes, 0, DataBytes.GetLength(0)))

                'convert the encrypted transaction back to a text string 
                Buffer = Convert.ToBase64String(DataBytes)

                'write out the encrypted transaction string
                SW.Write(Buffer)
                SW.Close()

            Else
                'open the file for output and DONT encrypt the string
                DataBytes = CType(StringToBytes(StringToWrite), Byte())

                If Not IsNothing(DataBytes) Then
                    System.IO.File.WriteAllBytes(FilePath, DataBytes)
                Else
                    System.IO.File.WriteAllText(FilePath, StringTable.GetString1())
                End If

            End If

        Catch ex As System.Exception

            Throw ex

        End Try


        'end of Write procedure

    End Sub

    Public Function StringToBytes(Data As String) As Object
        Dim DataBytes As Byte() = Nothing
        Dim Count As Long

        If Len(Data) > 0 Then
            ReDim DataBytes(Len(Data) - 1)
            For Count = 0 To Len(Data) - 1
                DataBytes(Count) = Asc(Mid(Data, Count + 1, 1))


            Next
        End If

        Return (DataBytes)

    End Function

    Public Function BytesToString(Data As Byte(), size As Integer) As String
        Dim Count As Long
        Dim Buffer = StringTable.GetString1()

        Try
            For Count = 0 To size - 1
                Buffer = Buffer & Chr(Data(Count))

            Next

        Catch ex As Exception

        End Try

        Return (Buffer)

    End Function

    Private Function BufferToSleepData(theString As String) As PatientSafety.SleepTransactionData
        'create a new string to hold the name of the property,
        'in lower case
        Dim propertyNameString As String
        'create a string which will hold a property's value
        Dim propertyValueString As String
        'create pointers to string locations where the property
        'markers are found.  A marker is positioned at the start of each
        'property name.
        Dim propertyNameStart As Integer
        'create a marker to indicate the end of the current property
        Dim propertyNameEnd As Integer
        'Create a marker to indicate the end of the current property value
        Dim propertyValueEnd As Integer
        'create a new sleeptransactiondata object.  Later, properties
        'will be set in this object.
        Dim sleepData As New PatientSafety.SleepTransactionData
        'create a variable to hold the property set arguments
        Dim propertySettingArguments As Object()

        Do
            propertyNameString = StringTable.GetString1()
            propertyValueString = StringTable.GetString1()

            'start the search for the next property name after
            'the end of the previous property.
            'if no property name is found, fall through to the end...

            propertyNameStart = InStr(propertyNameEnd + 1, theString, StringTable.GetString5(), CompareMethod.Binary)


            If (propertyNameStart <= 0) Then
                Exit Do
            End If

            propertyNameEnd = InStr(propertyNameStart + 1, theString, StringTable.GetString6(), CompareMethod.Binary)

            If (propertyNameEnd <= 0) Then
                Exit Do
            End If

            propertyNameString = LCase(Mid(theString, propertyNameStart + 1, (propertyNameEnd - propertyNameStart - 1)))

            propertyValueEnd = InStr(propertyNameEnd + 1, theString, (StringTable.GetString7() & propertyNameString & StringTable.GetString6()), CompareMethod.Binary)

            If (propertyValueEnd <= 0) Then
                Exit Do
            End If

            propertyValueString = Mid(theString, (propertyNameEnd + 1), (propertyValueEnd - propertyNameEnd - 1))

            'assign the value found between the two property name markers...

            sleepData.GetType().GetMember(propertyNameString).GetValue(0).SetValue(sleepData, propertySettingArguments) = propertyValueString

            'find the next property delimiter....

            propertyNameEnd = propertyValueEnd + Len(propertyNameString) + 2

        Loop While True

        Return sleepData

    End Function

End Module
