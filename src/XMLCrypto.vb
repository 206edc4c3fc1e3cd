Imports System.Security.Cryptography
Imports System.IO
Public Class XMLCrypto
    Public Event DataInputError()
    ''' <summary>
    ''' mKey doubles as the key-set flag, so WriteData and ReadData refuse to work until SetKey has
    ''' assigned it.
    ''' </summary>
    Private mKey() As Byte

    Private mDES As DESCryptoServiceProvider
    Private mIV(7) As Byte

    Private dsDataSet1 As DataSet

    Public Sub New()
        mDES = New DESCryptoServiceProvider()
    End Sub

    ''' <summary>
    ''' With Generate True the Key and IV arguments are ignored and random ones from the provider
    ''' are kept; otherwise the caller's arrays go to the provider, which rejects wrong sizes (DES
    ''' takes 8 bytes).
    ''' </summary>
    Public Sub SetKey(ByVal Key() As Byte, ByVal IV() As Byte, ByVal Generate As Boolean)
        If Generate Then
            mDES.GenerateKey()
            mDES.GenerateIV()
            mKey = mDES.Key
            mIV = mDES.IV
        Else
            mDES.Key = Key
            mDES.IV = IV
            mKey = Key
            mIV = IV

        End If

    End Sub

    ''' <summary>
    ''' Encrypts the DataSet's XML, schema included, with the current key and IV and overwrites
    ''' sFilename; the returned text reports the outcome.
    ''' </summary>
    Public Function WriteData(ByRef dsDataSet1 As DataSet, ByVal sFilename As String) As String

        'save the data again
        If mKey Is Nothing Then
            MessageBox.Show("No DES key")
            Return "Error in Data Save"
        Else

            ' Lets only one save on this instance use the provider at a time.
            SyncLock Me
                Dim fs As FileStream
                Dim cs As CryptoStream
                Try

                    fs = New FileStream(sFilename, FileMode.Create, FileAccess.ReadWrite)

                    Dim encryptor As ICryptoTransform = mDES.CreateEncryptor()

                    cs = New CryptoStream(fs, encryptor, CryptoStreamMode.Write)

                    dsDataSet1.WriteXml(cs, XmlWriteMode.WriteSchema)
                    ' Closing the CryptoStream first flushes the last padded block into the file
                    ' before the FileStream closes.
                    cs.Close()
                    fs.Close()
                    Return "Data converted and saved OK"

                Catch e As Exception
                    If cs IsNot Nothing Then cs.Close()
                    If fs IsNot Nothing Then fs.Close()
                    MessageBox.Show("Write data error " & e.ToString())
                    Return "Error in Data Save"
                End Try
            End SyncLock
        End If
    End Function


    ''' <summary>
    ''' The file must have been written by WriteData with the same key and IV, or decryption or
    ''' parsing throws and False is returned.
    ''' </summary>
    Public Function ReadData(ByRef ds As DataSet, ByVal sFilename As String) As Boolean
        If mKey Is Nothing Then
            ' There is no Return here, so the function yields False, the Boolean default.
            MessageBox.Show("No DES key")
        Else

            Dim fs As FileStream
            Try

                fs = New FileStream(sFilename, FileMode.Open, FileAccess.Read)

                Dim decryptor As ICryptoTransform = mDES.CreateDecryptor()

                Dim cs As CryptoStream = New CryptoStream(fs, decryptor, CryptoStreamMode.Read)

                ' ReadSchema rebuilds the tables from the schema written with the data.
                ds.ReadXml(cs, XmlReadMode.ReadSchema)

                fs.Close()
                Return True

            Catch e As Exception
                MessageBox.Show("Read Data error " & e.ToString())
                If fs IsNot Nothing Then fs.Close()
                Return False
            End Try
        End If
    End Function
End Class
