' Writes and reads the owner's in-memory records as a GZip-compressed file at the location held by
' the DB settings. WriteCompressed handles only the TAB format: it writes a header of the current
' table's primary field names, then every record's values, separated by spacer characters.
' ReadCompressed confirms through DB.TableExists that the table is present and leaves the reading
' to Engine.ReadCompressedData.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports System.Security.Cryptography
Public Class a_idxMemCompress

    Private IM As IdxMem

    Public Sub New(ByVal IdMem As IdxMem)
        Try
            Me.IM = IdMem

        Catch ex As Exception
            Utilities.LogException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after a complete write. It returns False when access is refused, when the
    ''' format is not TAB, or when writing fails; with debugging off, the failure is also stored in
    ''' Debug.Exception.
    ''' </summary>
    Public Function WriteCompressed() As Boolean
        Dim RetVal As Boolean
        Try
            If Not Me.IM.Setup.ValidateAccess(StringLookup.GetString(-101232849), False) Then Exit Function

            RetVal = True

            Select Case Me.IM.DB.DBFormat
                Case IdxMem.dbFormat.TAB
                    Dim outputFile As FileStream = Nothing
                    Try
                        ' FileMode.Create replaces any existing file of that name, so each call
                        ' rewrites the whole table.
                        outputFile = New FileStream(Me.IM.DB.PathName & StringLookup.GetString(-101230494) & Me.IM.DB.FileName, FileMode.Create)
                        Dim compressedStream As GZipStream = New GZipStream(outputFile, CompressionMode.Compress)
                        ' The encoded bytes are written as they are.
                        Dim writer As New BinaryWriter(compressedStream)

                        Dim header As String = String.Empty
                        ' Empty primary field names are skipped. For example, Id, an empty entry
                        ' and Name give Id, SpacerCharA, Name, SpacerCharA, then SpacerCharB.
                        For fieldIndex As Integer = 0 To Me.IM.Setup.CurrentTable._primarySet.Count - 1
                            If Me.IM.Setup.CurrentTable._primarySet.Item(fieldIndex) <> String.Empty Then
                                header &= Me.IM.Setup.CurrentTable._primarySet.Item(fieldIndex) & a_idxMemUtil.SpacerCharA
                            End If
                        Next
                        header &= a_idxMemUtil.SpacerCharB

                        If Me.IM.DB.DBFormat = IdxMem.dbFormat.TAB Then
                            Dim utf8Encoder As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
                            writer.Write(utf8Encoder.GetBytes(header))
                        End If

                        Dim recordIndex As Integer
                        For recordIndex = 0 To Me.IM.DataHolder.Count - 1
                            Dim record As a_idxMemSet
                            record = DirectCast(Me.IM.DataHolder.Item(recordIndex), a_idxMemSet)

                            Dim valueIndex As Integer
                            ' The column count comes from ResultSet.Count rather than from the
                            ' record, so every record in DataHolder must hold at least that many
                            ' values.
                            For valueIndex = 0 To Me.IM.ResultSet.Count - 1
                                Dim utf8Encoder As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
                                ' The encoder member is chosen by a looked-up name and invoked by
                                ' late binding; its result goes to the writer.
                                writer.Write(CallByName(utf8Encoder, StringLookup.GetString(-101232646), CallType.Get, record(valueIndex) & a_idxMemUtil.SpacerCharB))
                            Next
                        Next

                        ' Closing the writer also closes the GZip stream and the file beneath it,
                        ' which flushes the compressed data.
                        writer.Close()

                        writer.Dispose()
                        writer = Nothing
                        outputFile.Dispose()
                        outputFile = Nothing

                    Catch writeException As Exception
                        ' The file is released, so a later call can write it again.
                        If outputFile IsNot Nothing Then outputFile.Dispose()
                        If Not Me.IM.Debug._debugEnabled Then
                            Me.IM.Debug.Exception = writeException
                            ' This rethrow is caught by the outer catch, which logs it and
                            ' returns False. Debug.Exception keeps the original for inspection.
                            Throw New InvalidOperationException(writeException.Message)
                        Else
                            Utilities.LogException(writeException, String.Empty)
                        End If
                        Return False

                    End Try
                ' Any other format raises an error that the outer catch logs, so the function
                ' returns False.
                Case Else
                    RetVal = False
                    Throw New InvalidOperationException(StringLookup.GetString(-101232661))
            End Select

        Catch formatException As Exception
            Utilities.LogException(formatException, String.Empty)
            RetVal = False
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns Engine.ReadCompressedData's result. It returns 0 when access is refused or when an
    ''' error is logged with debugging on; with debugging off, errors are stored in Debug.Exception
    ''' and rethrown.
    ''' </summary>
    Public Function ReadCompressed() As Integer
        Dim RetVal As Integer
        Try
            If Not Me.IM.Setup.ValidateAccess(StringLookup.GetString(-101236655), False) Then Exit Function


            ' check aleady exist
            If Not Me.IM.DB.TableExists() Then
                ' The message for a missing table includes the full file path; this error passes
                ' through the same catch as any other error.
                Throw New InvalidOperationException(StringLookup.GetString(-101236628) & Me.IM.DB.PathName & StringLookup.GetString(-101230494) & Me.IM.DB.FileName & StringLookup.GetString(-101229691))
            End If

            If Me.IM.DB.TableExists Then
                RetVal = Me.IM.Engine.ReadCompressedData()
            Else
                RetVal = -1
            End If
        Catch readException As Exception
            If Not Me.IM.Debug._debugEnabled Then
                Me.IM.Debug.Exception = readException
                Throw New InvalidOperationException(readException.Message)
            Else
                Utilities.LogException(readException, String.Empty)
                RetVal = 0
            End If
        End Try
        Return RetVal
    End Function

End Class
