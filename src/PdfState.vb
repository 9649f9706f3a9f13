''' <summary>
''' Per-file data of cls_idxPDF: kk the object table, kl the file's lines, kn the open file, ko a
''' stream position, kp the character map, kq the text entries, kr a count of dictionaries and ks
''' the file's bytes.
''' </summary>
Friend Class PdfState
    Friend kk As IdxMemDatabase
    Friend kl As ArrayList
    Friend kn As System.IO.FileStream
    Friend ko As Integer
    Friend kp As ArrayList
    Friend kq As ArrayList
    Friend kr As Integer
    Friend ks As Byte()
End Class
