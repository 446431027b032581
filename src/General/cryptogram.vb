Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Configuration
Namespace General
    Public Class cryptogram
#Region " Static Methods to deal with configuration cryptography and hashing "

        Public Enum symmProvEnum
            DES
            RC2
            Rijndael
        End Enum

        Private Shared Function getOrCreateNode(ByVal name As String, ByVal parentElement As Xml.XmlNode) As Xml.XmlNode
            Dim thisNode As XmlNode = Nothing
            Dim counter As Integer
            For counter = 0 To parentElement.ChildNodes.Count - 1
                If parentElement.ChildNodes(counter).Name = name Then
                    thisNode = parentElement.ChildNodes(counter)
                End If
            Next
            Dim xmlns As String = functions.toStr(parentElement.OwnerDocument.DocumentElement.NamespaceURI, False)
            If IsNothing(thisNode) Then
                thisNode = parentElement.OwnerDocument.CreateElement(name, xmlns)
                parentElement.AppendChild(thisNode)
            End If
            Return thisNode
        End Function

        Private Shared Function getOrCreateAttribute(ByVal name As String, ByVal parentElement As Xml.XmlNode) As Xml.XmlAttribute
            Dim thisAttribute As XmlAttribute = Nothing

            thisAttribute = parentElement.Attributes.GetNamedItem(name)
            If IsNothing(thisAttribute) Then
                thisAttribute = parentElement.OwnerDocument.CreateAttribute(name)
                parentElement.Attributes.Append(thisAttribute)
            End If
            Return thisAttribute
        End Function

        Public Shared Function getMachineKeySectionDescriptionKey() As String
            Try
                Return ConfigurationManager.AppSettings("MachineDecryptionKey")
            Catch ex As Exception
                If functions.isEmpty(ConfigurationManager.AppSettings("MachineDecryptionKey")) Then
                    Return "abc"
                Else
                    Return ConfigurationManager.AppSettings("MachineDecryptionKey")
                End If

            End Try
        End Function

        Private Shared _localKeyID As String
        Public Shared ReadOnly Property localKeyID() As String
            Get
                If functions.isEmpty(_localKeyID) Then
                    Try
                        _localKeyID = functions.toStr(getMachineKeySectionDescriptionKey(), False)
                    Catch
                    End Try
                    If functions.isEmpty(_localKeyID) Then
                        Dim additionalConfigs As New Hashtable
                        additionalConfigs.Add("validationKey", getRandomKey(20))
                        additionalConfigs.Add("decryptionKey", getRandomKey(24))
                        _localKeyID = functions.toStr(getMachineKeySectionDescriptionKey(), False)
                    End If
                End If
                Return _localKeyID
            End Get
        End Property
        Private Shared Function getRandomKey(ByVal numBytes As Integer) As String
            Dim randomizer As RNGCryptoServiceProvider
            Dim byteArray As Byte()
            randomizer = New RNGCryptoServiceProvider
            ReDim byteArray(numBytes - 1)
            randomizer.GetBytes(byteArray)
            Return BytesToHexString(byteArray)
        End Function

        Public Shared Function BytesToHexString(ByVal bytes() As Byte, Optional ByVal prefix As String = "") As String
            Dim sb As New StringBuilder(64)
            Dim counter As Integer
            If Not functions.isEmpty(prefix) Then
                For counter = 0 To bytes.Length - 1
                    sb.Append(prefix)
                    sb.Append(String.Format("{0:X2}", bytes(counter)))
                Next
            Else
                For counter = 0 To bytes.Length - 1
                    sb.Append(prefix & String.Format("{0:X2}", bytes(counter)))
                Next
            End If
            Return sb.ToString()
        End Function

        Private Shared ReadOnly Property localKey() As String
            Get
                Return localKeyID
            End Get
        End Property

        Private Shared ReadOnly Property keyHash(ByVal key As String) As Integer
            Get
                Return key.GetHashCode()
            End Get
        End Property

        Private Shared ReadOnly Property encoding() As System.Text.Encoding
            Get
                Return System.Text.Encoding.GetEncoding(encodingName)
            End Get
        End Property
#End Region

#Region " Static entry points to Cryptography "
        Private Shared encodingName As String = "UTF-8" 'could have been e.g  "UTF-7"
        Private Shared localProv As symmProvEnum = symmProvEnum.Rijndael
        Public Shared Function localEncrypt(ByVal textIn As String) As String
            Dim crypt As New cryptogram(localProv)
            Return crypt.encrypt(textIn, localKey)
        End Function

        Public Shared Function localDecrypt(ByVal bytes() As Byte) As Byte()
            Dim crypt As New cryptogram(localProv)
            Return crypt.decrypt(bytes, localKey)
        End Function

        Public Shared Function localEncrypt(ByVal bytes() As Byte) As Byte()
            Dim crypt As New cryptogram(localProv)
            Return crypt.encrypt(bytes, localKey)
        End Function

        Public Shared Function localDecrypt(ByVal textIn As String) As String
            Dim crypt As New cryptogram(localProv)
            Return crypt.decrypt(textIn, localKey)
        End Function
#End Region


#Region " Instance-level service provider usage "
        Private mobjCryptoService As SymmetricAlgorithm

        Public Sub New(ByVal netSelected As symmProvEnum)
            Select Case netSelected
                Case symmProvEnum.DES
                    mobjCryptoService = New DESCryptoServiceProvider
                Case symmProvEnum.RC2
                    mobjCryptoService = New RC2CryptoServiceProvider
                Case symmProvEnum.Rijndael
                    mobjCryptoService = New RijndaelManaged
            End Select
        End Sub

        Public Sub New(ByVal serviceProvider As SymmetricAlgorithm)
            mobjCryptoService = serviceProvider
        End Sub

        Private Function getLegalKey(ByVal Key As String) As Byte()

            Dim sTemp As String
            If mobjCryptoService.LegalKeySizes.Length > 0 Then
                Dim moreSize As Integer = mobjCryptoService.LegalKeySizes(0).MinSize
                ' key sizes are in bits
                While (Key.Length * 8) > moreSize And _
                  mobjCryptoService.LegalKeySizes(0).SkipSize > 0
                    moreSize += mobjCryptoService.LegalKeySizes(0).SkipSize
                End While
                sTemp = Key.PadRight(Convert.ToInt32(moreSize / 8), CChar(" "))
            Else
                sTemp = Key
            End If

            ' convert the secret key to byte array
            Dim keyBytes As Byte() = Encoding.ASCII.GetBytes(sTemp)

            ' Set the length of the key to the length of the values in the LegalKeySizes Array
            Dim maxSize As Integer = Convert.ToInt32(mobjCryptoService.LegalKeySizes(0).MaxSize / 8)
            Dim bytKeyNEW As Byte()

            If keyBytes.Length > maxSize Then
                ReDim bytKeyNEW(maxSize - 1)
                Array.Copy(keyBytes, 0, bytKeyNEW, 0, maxSize)
            Else
                bytKeyNEW = keyBytes
            End If
            Return bytKeyNEW
        End Function

        Private Function getLegalIV(ByVal IV As String) As Byte()

            Dim sTemp As String

            If mobjCryptoService.LegalBlockSizes.Length > 0 Then
                Dim moreSize As Integer = mobjCryptoService.LegalBlockSizes(0).MinSize
                ' block sizes are in bits
                While (IV.Length * 8) > moreSize And _
                  mobjCryptoService.LegalBlockSizes(0).SkipSize > 0
                    moreSize += mobjCryptoService.LegalBlockSizes(0).SkipSize
                End While
                sTemp = IV.PadRight(Convert.ToInt32(moreSize / 8), CChar(" "))
            Else
                sTemp = IV
            End If

            ' Convert the secret IV to byte array

            Dim ivBytes As Byte() = Encoding.ASCII.GetBytes(sTemp)

            ' Set the length of the IV to the length of the service provider's IV
            Dim maxSize As Integer = mobjCryptoService.IV.Length
            Dim bytKeyNEW As Byte()
            If ivBytes.Length > maxSize Then
                ReDim bytKeyNEW(maxSize - 1)
                Array.Copy(ivBytes, 0, bytKeyNEW, 0, maxSize)
            Else
                bytKeyNEW = ivBytes
            End If
            Return bytKeyNEW
        End Function

        Public Function encrypt(ByVal Source As String, ByVal Key As String) As String
            Dim cipherBytes As Byte()
            Dim retVal As String

            cipherBytes = encrypt(encoding.GetBytes(Source), Key)
            retVal = Convert.ToBase64String(cipherBytes)
            retVal = encode.replaceStandardToUrlSafeBase64(retVal)
            Return retVal

        End Function

        Public Function encrypt(ByVal Source() As Byte, ByVal Key As String) As Byte()
            ' Create a Stream for encryption and a stream to output
            Dim objMemStream As New MemoryStream()


            ' Generate the keys using the legal size of key and block
            ' otherwise it will throw "Specified key is not a valid size for this algorithm" IF THE KEY IS LESS
            mobjCryptoService.Key = getLegalKey(Key)
            mobjCryptoService.IV = getLegalIV(Key)


            ' Create CryptoStream for writing and for encryption using KEY and IV.

            Dim objEncryptor As ICryptoTransform = mobjCryptoService.CreateEncryptor()

            ' Create stream to write encrypted data
            Dim objCryptStream As New CryptoStream( _
                objMemStream, objEncryptor, CryptoStreamMode.Write)

            ' Write data to the encryption stream
            objCryptStream.Write(Source, 0, Source.Length)

            ' Complete encryption (writing padding, if applicable).
            objCryptStream.FlushFinalBlock()


            ' GenerateByteArray of encrypted Data, all of it: a cipher text may end in zero bytes
            Return objMemStream.ToArray()
        End Function
        Public Function decrypt(ByVal Source() As Byte, ByVal Key As String) As Byte()
            ' Create a Stream for decryption

            ' Create Byte array of encrypted data using full lenght
            Dim objMemStream As New MemoryStream( _
                Source, 0, Source.Length)

            ' Generate the keys using the legal size of key and block
            ' otherwise it will throw "Specified key is not a valid size for this algorithm" IF THE KEY IS LESS
            mobjCryptoService.Key = getLegalKey(Key)
            mobjCryptoService.IV = getLegalIV(Key)

            ' Create CryptoStream for reading and for decryption using KEY and IV.
            Using objDecryptor As ICryptoTransform = mobjCryptoService.CreateDecryptor(), _
                objCryptStream As New CryptoStream(objMemStream, objDecryptor, CryptoStreamMode.Read), _
                objPlainStream As New MemoryStream()
                ' The plain bytes are copied as they are; they need not be text.
                objCryptStream.CopyTo(objPlainStream)
                Return objPlainStream.ToArray()
            End Using
        End Function
        Public Function decrypt(ByVal Source As String, ByVal Key As String) As String
            Dim bytesBuff As Byte()
            Source = encode.replaceUrlSafeToStandardBase64(Source)
            bytesBuff = Convert.FromBase64String(Source)
            Try
                Return Me.tryDecrypt(bytesBuff, Key)
            Catch exc As Exception
                Dim lastException As Exception = Nothing
                For counter As Integer = 1 To 3
                    'Faccio reiterato tentativo di decrittazione aumentando di uno di volta in volta 
                    'la lunghezza simulando la lunghezza del segmneto salvato. NOTA: le chiavi di 
                    'protezione configurate rigenerano comunque la situazione originale.
                    Dim bytesBuff2(bytesBuff.Length) As Byte
                    Try
                        Array.Copy(bytesBuff, bytesBuff2, bytesBuff.Length)
                        bytesBuff2(bytesBuff2.Length - 1) = 0
                        Dim retVal As String = Me.tryDecrypt(bytesBuff2, Key)
                        lastException = Nothing
                        Return retVal
                    Catch excI As Exception
                        lastException = excI
                        bytesBuff = bytesBuff2
                    End Try
                Next
                If Not IsNothing(lastException) Then
                    Throw lastException
                End If
            End Try
            Return Nothing
        End Function
        Private Function tryDecrypt(ByVal bytIn As Byte(), ByVal key As String) As String
            ' Create a Stream for decryption

            ' Create Byte array of encrypted data using full lenght

            Dim objMemStream As New MemoryStream(bytIn, 0, bytIn.Length)

            ' Generate the keys using the legal size of key and block
            ' otherwise it will throw "Specified key is not a valid size for this algorithm" IF THE KEY IS LESS
            mobjCryptoService.Key = getLegalKey(key)
            mobjCryptoService.IV = getLegalIV(key)
            ' Create CryptoStream for reading and for decryption using KEY and IV.
            Using objDecryptor As ICryptoTransform = mobjCryptoService.CreateDecryptor(), _
                objCryptStream As New CryptoStream(objMemStream, objDecryptor, CryptoStreamMode.Read), _
                objStreamReader As New StreamReader(objCryptStream)

                ' Read and convert the decrypted stream to a string and return the result
                Return objStreamReader.ReadToEnd()
            End Using
        End Function
#End Region



#Region " Tests and utility functions "
        Private Shared Function repeat(ByVal str As String, ByVal multiple As Integer) As String
            Dim counter As Integer
            Dim returnValue As String = ""
            While counter < multiple
                counter += 1
                returnValue &= str
            End While
            Return returnValue
        End Function
#End Region


    End Class
End Namespace
