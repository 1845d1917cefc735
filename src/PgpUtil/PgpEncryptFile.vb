' Encrypts a file for one OpenPGP recipient using Bouncy Castle. The instance EncryptFile reads an
' ASCII-armored public key file and takes the first encryption-capable key from its ring. It
' passes that key to the shared EncryptFile, which compresses the input, encrypts it with AES-256
' and writes the result as armored or binary output. A failure reaches the caller as an exception,
' not as a False result.
Imports Org.BouncyCastle.Bcpg.OpenPgp
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Bcpg
Imports System.io

Namespace PgpUtil
    Public Class PgpEncryptFile
        ''' <summary>
        ''' Returns True whenever it returns at all, because a missing ring and any failure in the
        ''' shared overload are both thrown to the caller, so callers must catch rather than test
        ''' the result. Armor and the integrity check are always switched on here.
        ''' </summary>
        Public Function EncryptFile(ByVal sourceFileName As String, ByVal targetFileName As String, ByVal publicKeyFileName As String) As Boolean

            Dim _encStatus As Boolean = False
            Dim pubRing As PgpPublicKeyRing = asciiPublicKeyToRing(publicKeyFileName)
            If pubRing IsNot Nothing Then
                Try
                    EncryptFile(sourceFileName, targetFileName, getFirstPublicEncryptionKeyFromRing(pubRing), True, True)
                    _encStatus = True
                Catch ex As Exception
                    Throw ex
                End Try

            Else
                Throw New ArgumentException("Can't find encryption key")

            End If
            Return _encStatus

        End Function

        ''' <summary>
        ''' Only the first object in the armored stream is read; if that object is not a public key
        ''' ring, TryCast gives Nothing and EncryptFile raises "Can't find encryption key".
        ''' </summary>
        Private Function asciiPublicKeyToRing(ByVal ascfilein As String) As PgpPublicKeyRing
            Using ascin As Stream = File.OpenRead(ascfilein)
                Dim bascin As New ArmoredInputStream(ascin)
                Dim opf As New PgpObjectFactory(bascin)
                Dim pkr As PgpPublicKeyRing = TryCast(opf.NextPgpObject(), PgpPublicKeyRing)
                Return pkr
            End Using
        End Function

        ''' <summary>
        ''' Keys are checked in the order the ring yields them, and the first with IsEncryptionKey
        ''' set is used even if later keys also qualify.
        ''' </summary>
        Private Function getFirstPublicEncryptionKeyFromRing(ByVal pkr As PgpPublicKeyRing) As PgpPublicKey
            For Each pk As PgpPublicKey In pkr.GetPublicKeys()
                If pk.IsEncryptionKey Then
                    Return pk
                End If
            Next
            Throw New ArgumentException("Can't find encryption key in key ring.")
        End Function

        Public Shared Sub EncryptFile(ByVal inputFile As String, ByVal outputFile As String, ByVal encKey As PgpPublicKey, ByVal armor As Boolean, ByVal withIntegrityCheck As Boolean)
            Try

                Using memoryStream As New MemoryStream()

                    Dim comData As New PgpCompressedDataGenerator(CompressionAlgorithmTag.Zip)
                    PgpUtilities.WriteFileToLiteralData(comData.Open(memoryStream), PgpLiteralData.Binary, New FileInfo(inputFile))
                    ' Closing the compressor flushes its last bytes into memoryStream, so ToArray
                    ' must come after this call or the compressed packet would be incomplete.
                    comData.Close()
                    Dim cPk As New PgpEncryptedDataGenerator(SymmetricKeyAlgorithmTag.Aes256, withIntegrityCheck, New SecureRandom())
                    cPk.AddMethod(encKey)
                    Dim bytes As Byte() = memoryStream.ToArray()

                    Using outStr As Stream = File.Create(outputFile)
                        If armor Then

                            Using armoredStream As New ArmoredOutputStream(outStr)
                                ' Passing the known length lets the generator write a fixed-length
                                ' packet; the inner Using closes first so the encrypted packet is
                                ' finished before the armor trailer is written.
                                Using cos As Stream = cPk.Open(armoredStream, bytes.Length)
                                    cos.Write(bytes, 0, bytes.Length)
                                End Using
                            End Using

                        Else

                            Using cos As Stream = cPk.Open(outStr, bytes.Length)
                                cos.Write(bytes, 0, bytes.Length)
                            End Using

                        End If
                    End Using
                End Using
            Catch ex As Exception

                Throw ex
            End Try
        End Sub

    End Class
End Namespace
