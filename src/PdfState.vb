''' <summary>
''' Per-file data of cls_idxPDF: the object table, the file's lines, the open file, the stream's
''' length, the character map, the text entries, a count of dictionaries and the file's bytes.
''' </summary>
Friend Class PdfState
    Friend ObjectTable As IdxMemDatabase
    Friend Lines As ArrayList
    Friend PdfStream As System.IO.FileStream
    Friend StreamLength As Integer
    Friend CharMap As ArrayList
    Friend TextEntries As ArrayList
    Friend DictionaryCount As Integer
    Friend FileBytes As Byte()
End Class
