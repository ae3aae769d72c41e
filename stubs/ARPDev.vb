' Stand-in for the ARPDev helper library: MIME header encoding (handed on to MimeKit) and the
' licence check. No licence key exists here and none may be made, so no feature is ever licensed.
Imports System.Text

Namespace ARPDev

    Public Module TransferEncoding

        ' Nothing stays Nothing and printable ASCII is returned as sent; other text becomes RFC 2047
        ' encoded words in the given character set.
        Public Function EncodeMIMEHeader(ByVal Text As String, ByVal Charset As String, Optional ByVal Fold As Boolean = False, Optional ByVal Quote As Boolean = False) As String
            If Not StringNeedsEncoding(Text) Then Return Text
            Return Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodeText(Encoding.GetEncoding(Charset), Text))
        End Function

        Public Function StringNeedsEncoding(ByVal Text As String) As Boolean
            Return Text IsNot Nothing AndAlso Text.Any(Function(c) c < " "c OrElse c > "~"c)
        End Function

    End Module

    Public Module Licensing

        Public Function IsFeatureLicensed(ByVal Feature As Long) As Boolean
            Return False
        End Function

    End Module

End Namespace
