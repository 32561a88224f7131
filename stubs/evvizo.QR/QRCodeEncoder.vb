' Stand-in for the QR encoder evvizo.QR.Codec.QRCodeEncoder that globales.FuncionQR calls; that
' library is served by no registry. It holds only what FuncionQR uses and hands the encoding on to
' the QRCoder package, passing on the text, version, error-correction level and module scale.
Imports QRCoder

Namespace Global.evvizo.QR.Codec

    Public Class QRCodeEncoder

        Public Enum ENCODE_MODE
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            L
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE
        Public Property QRCodeScale As Integer
        Public Property QRCodeVersion As Integer
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION

        ''' <summary>
        ''' Byte mode is QRCoder's forced UTF-8 byte encoding; the level is matched by its name.
        ''' </summary>
        Public Function Encode(ByVal content As String) As System.Drawing.Bitmap
            Dim nivel = CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), QRCodeErrorCorrect.ToString()), QRCodeGenerator.ECCLevel)
            Using generador As New QRCodeGenerator()
                Using datos = generador.CreateQrCode(content, nivel, QRCodeEncodeMode = ENCODE_MODE.BYTE, False, QRCodeGenerator.EciMode.Default, QRCodeVersion)
                    Using codigo As New QRCode(datos)
                        Return codigo.GetGraphic(QRCodeScale)
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
