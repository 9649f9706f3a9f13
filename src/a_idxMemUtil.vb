''' <summary>
''' Shared helpers work on plain strings, and instance members need the IdxMem passed to the
''' constructor.
''' </summary>
Public Class a_idxMemUtil
  Private _FldNames As a_idxMemSet
  Private _IM As IdxMem
  ''' <summary>
  ''' SpacerCodeA and SpacerCodeB give the codes of these two spacer characters, so change each
  ''' pair together.
  ''' </summary>
  Friend Shared SpacerCharA As Char = "ý"
  Friend Shared SpacerCodeA As Integer = 253
  Friend Shared SpacerCodeB As Integer = 254
  Friend Shared SpacerCharB As Char = "þ"
  Friend Sub New(ByVal pData As IdxMem)
    _IM = pData
  End Sub

  Public Shared Function StripTab(ByVal IStr As String) As String
    ' IStr is read before the Try, so Nothing is not caught here. Each spacer becomes one space,
    ' so the length is kept, and other failures return the empty string.
    Dim VThisIsASuperFastStringBuilder As New System.Text.StringBuilder(IStr.Length)
    Dim VUseThisInstead As String = String.Empty
    Dim VIndex As Integer
    Try
      For VIndex = 0 To (IStr.Length - 1)
        If IStr.Substring(VIndex, 1) = SpacerCharA Or IStr.Substring(VIndex, 1) = SpacerCharB Then
          VThisIsASuperFastStringBuilder.Append(" "c)
        Else
          VThisIsASuperFastStringBuilder.Append(IStr.Substring(VIndex, 1))
        End If
      Next
      VUseThisInstead = VThisIsASuperFastStringBuilder.ToString
      IStr = Nothing
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try

    Return VUseThisInstead
  End Function

  ''' <summary>
  ''' Characters with codes below 32 or above 126, except 222, become Chr(&amp;HA8). Each single
  ''' quote is then doubled and the whole value wrapped, so "O'Brien" gives "'O''Brien'". Nothing
  ''' fails at Contains and yields the empty string after logging.
  ''' </summary>
  Friend Shared Function WrapInQuotes(ByVal pStr As String) As String
    Dim vStr As String = String.Empty
    Dim vZ As String
    Try
      For vDx As Integer = 1 To Len(pStr)
        vZ = Mid$(pStr, vDx, 1)
        If (Asc(vZ) < 32 Or Asc(vZ) > 126) And Asc(vZ) <> 222 Then
          ' Mid$ changes only this ByVal copy, and the caller's string is untouched.
          Mid$(pStr, vDx, 1) = (Chr(&HA8))
        End If
      Next
      Dim vThisIsASuperFastStringBuilder As String
      If pStr.Contains("'") Then
        vThisIsASuperFastStringBuilder = pStr
        pStr = String.Empty
        For vDx As Integer = 0 To vThisIsASuperFastStringBuilder.Length - 1
          If vThisIsASuperFastStringBuilder.Substring(vDx, 1) = "'" Then
            pStr += "''"
          Else
            pStr += vThisIsASuperFastStringBuilder.Substring(vDx, 1)
          End If
        Next
      End If
      vStr = "'" & pStr & "'"
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try
    Return vStr
  End Function


  Public Shared Function RemoveSingleQuotes(ByVal StringToModify As String) As String
    Dim VRet As String = String.Empty
    Try
      ' One leading quote (' or Chr(&HA8)) is removed, and a trailing one only after that, and
      ' the two ends may differ. Doubled inner quotes stay, so "'O''Brien'" gives "O''Brien". A
      ' lone quote fails the end test and yields the empty string.
      If StringToModify.Length > 0 AndAlso ((StringToModify.Substring(0, 1) = "'") Or (StringToModify.Substring(0, 1) = Chr(&HA8))) Then
        StringToModify = StringToModify.Substring(1, StringToModify.Length - 1)
        If StringToModify.Substring(StringToModify.Length - 1, 1) = "'" Or (StringToModify.Substring(StringToModify.Length - 1, 1) = Chr(&HA8)) Then
          StringToModify = StringToModify.Substring(0, StringToModify.Length - 1)
        End If
      End If
      VRet = StringToModify
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try
    Return VRet
  End Function


  ''<summary>Generally only used internally</summary>
  Friend Shared Function TrimQuotes(ByRef StringToModify As String) As Boolean
    ' Returns True only when both ends were stripped. When only the leading quote matches,
    ' StringToModify is still shortened and False is returned. A lone quote leaves an empty
    ' string, and the failed end test is logged.
    Try
      If StringToModify.Length > 0 AndAlso ((StringToModify.Substring(0, 1) = "'") Or (StringToModify.Substring(0, 1) = Chr(&HA8))) Then
        StringToModify = StringToModify.Substring(1, StringToModify.Length - 1)
        If StringToModify.Substring(StringToModify.Length - 1, 1) = "'" Or (StringToModify.Substring(StringToModify.Length - 1, 1) = Chr(&HA8)) Then
          StringToModify = StringToModify.Substring(0, StringToModify.Length - 1)
          Return True
        End If
      End If
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try
  End Function
  ''' <summary>
  ''' Removes every "&lt;&gt;" pair from DataRecord in place. An empty string returns True, and
  ''' Nothing reaches the outer handler and gives False.
  ''' </summary>
  Friend Function RemoveDuplicateQuotes(ByRef DataRecord As String) As Boolean
    Dim VIx As Integer = 0
    Try
      If DataRecord.Length > 0 Then
        ' The For bound is fixed when the loop starts, but the string shrinks on each removal.
        ' Stepping VIx back rechecks the same position, and the test below leaves once no full
        ' pair can start at VIx + 1. Example: "a<><>b" becomes "ab".
        For VIx = 0 To DataRecord.Length - 2
          Try
            If DataRecord.Substring(VIx, 2) = "<>" Then
              DataRecord = DataRecord.Substring(0, VIx) & DataRecord.Substring(VIx + 2, DataRecord.Length - VIx - 2)
              VIx -= 1
            End If
            If VIx >= DataRecord.Length - 2 Then Exit For
          Catch exi As Exception 'out of bounds only
            ' With PutInDebugInfoNoExceptions off, the exception is stored on _IM.Debug instead
            ' of being logged. Both paths return False and leave DataRecord with the pairs
            ' removed so far.
            If Not _IM.Debug._debugEnabled Then
              _IM.Debug.Exception = exi
              Return False
            Else
              Utilities.LogException(exi, String.Empty)
              Return False
            End If
          End Try
        Next
      End If
      Return True
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
      Return False
    End Try
  End Function
  ''<summary>Pass a String, it will be padded with spaces(sPad) if necessary, to achieve SizeToAchieve length</summary>
  ''<remarks>pass a string of any length. Pass the int of the desired length.
  ''If the string is longer than SizeToAchieve, it will be trimmed until it is the correct length and returned.
  ''the string will be Rtrimmed <b>before</b> padding or trimming occurs</remarks>
  Public Shared Function PadString(ByVal InString As String, ByVal SizeToAchieve As Integer) As String
    ' Trimming runs before the Try, so Nothing is not caught here. Example with size 5: "ab  "
    ' gives "ab   " and "abcdefg" gives "abcde".
    Dim vInString As String = InString.TrimEnd
    Try
      If SizeToAchieve > 99 Then
        Throw New InvalidOperationException("OperationECannotBePerformed_OBJECTSIZEGREATERTHAN99")
      End If

      If vInString.Length < SizeToAchieve Then
        ' Capacity 99 is always enough, since this branch builds exactly SizeToAchieve
        ' characters, which the check above holds to 99 or less.
        Dim VThisIsASuperFastStringBuilder As New System.Text.StringBuilder(vInString, 99)
        VThisIsASuperFastStringBuilder.Append(" "c, SizeToAchieve - vInString.Length)
        vInString = VThisIsASuperFastStringBuilder.ToString
        VThisIsASuperFastStringBuilder = Nothing
      ElseIf vInString.Length > SizeToAchieve Then
        vInString = vInString.Substring(0, SizeToAchieve)
      Else
        vInString = vInString
      End If
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
      vInString = String.Empty
    End Try

    Return vInString
  End Function

  ''<summary>Pass a string the data dictionary field name and it will be translated to and IdxMem friendly field name</summary>
  Public Shared Function TranslateDBFieldToIdxMemFormat(ByVal SchemaFieldName As String) As String
    Dim VRTn As String = String.Empty
    Dim vIndex As Integer
    ' Only names containing "&" change. Each "&" becomes "ampersand", then "&" goes before every
    ' character between "A" and "]". With binary comparison, "R&D" gives "&Rampersand&D". There
    ' is no Try here, so errors reach the caller.
    If SchemaFieldName.Contains("&") Then
      SchemaFieldName = SchemaFieldName.Replace("&", "ampersand")
      For vIndex = 0 To SchemaFieldName.Length - 1
        If SchemaFieldName.Substring(vIndex, 1) >= "A" And SchemaFieldName.Substring(vIndex, 1) <= "]" Then
          VRTn += "&"
        End If
        VRTn += SchemaFieldName.Substring(vIndex, 1)
      Next
    Else
      VRTn = SchemaFieldName
    End If
    Return VRTn
  End Function

  ''' <summary>
  ''' Stops the attached ListView, if any, from redrawing until EnableScreenUpdate.
  ''' </summary>
  Friend Sub DisableScreenUpdate()
    If _IM.ListView.MyListview IsNot Nothing Then _IM.ListView.MyListview.BeginUpdate()
  End Sub

  Friend Sub EnableScreenUpdate()
    If _IM.ListView.MyListview IsNot Nothing Then _IM.ListView.MyListview.EndUpdate()
  End Sub

  'internal only SHOULD NOT BE CALLED EXTERNALLY
  ''<summary>Loads a collection of field names not their idxMem translated names</summary>
  ''<remarks>This is an internal function and should never be called externally</remarks>
  Friend Sub LoadValueSet()
    Try
      ' Replaces any earlier set, and entries keep the DataDictionary index order that
      ' SaveValueSet relies on.
      _FldNames = New a_idxMemSet
      Dim vFieldSeq As Integer
      For vFieldSeq = 0 To _IM.Setup.CurrentTable._primarySet.Count - 1
        _FldNames.Add(_IM.Setup.CurrentTable._primarySet(vFieldSeq).ToString)
      Next
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try
  End Sub
  ''<summary>Writes the collection of field names back</summary>
  ''<remarks>This is an internal function and should never be called externally</remarks>
  Friend Sub SaveValueSet()
    Try
      Dim vFieldSeq As Integer
      ' Needs LoadValueSet to have run with the same field count. Otherwise the failing index is
      ' logged, and the fields before it are already overwritten.
      For vFieldSeq = 0 To _IM.Setup.CurrentTable._primarySet.Count - 1
        _IM.Setup.CurrentTable._primarySet(vFieldSeq) = _FldNames(vFieldSeq).ToString
      Next
    Catch ex As Exception
      Utilities.LogException(ex, String.Empty)
    End Try
  End Sub

End Class

''' <summary>
''' Options for record writes on one IdxMem. The property setters here never change _isDirty.
''' </summary>
Public Class a_idxMemWriteOptions
  Private _IM As IdxMem
  Protected a_AppendRecords As Boolean = False
  Protected a_FieldBeginsWith As String = String.Empty
  Protected a_SkipFieldKey As IdxMem.eField = IdxMem.eField.FieldIsNotDefined
  Friend _isDirty As Boolean = False
  Protected a_MaxRecords As Integer = 0
  Protected a_ForceNoNulls As Boolean
  Friend Sub New(ByVal pData As IdxMem)
    _IM = pData
    FieldBeginsWith = String.Empty
    _isDirty = False
  End Sub
  Public Property MaxRecords() As Integer
    Get
      Dim vRtn As Integer
      Try
        vRtn = a_MaxRecords
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
      Return vRtn
    End Get
    Set(ByVal Value As Integer)
      Try
        a_MaxRecords = Value
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
    End Set
  End Property
  ''<summary>You can use this to make sure teh next Write occurs to the next availabel data position in teh file</summary>
  Public Property AppendRecords() As Boolean
    Get
      Dim vRtn As Boolean
      Try
        vRtn = a_AppendRecords
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
      Return vRtn
    End Get
    Set(ByVal Value As Boolean)
      Try
        a_AppendRecords = Value
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
    End Set
  End Property
  ''<summary>lets you specify that the Write programming should only write to the fields that begin with specified value</summary>
  Public Property FieldBeginsWith() As String
    Get
      Dim vRtn As String
      Try
        vRtn = a_FieldBeginsWith
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
        vRtn = String.Empty
      End Try
      Return vRtn
    End Get
    Set(ByVal Value As String)
      Try
        a_FieldBeginsWith = Value
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
    End Set
  End Property
  Public Property NoNullsAllowed() As Boolean
    Get
      Dim vRtn As Boolean
      Try
        vRtn = a_ForceNoNulls
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
      Return vRtn
    End Get
    Set(ByVal Value As Boolean)
      Try
        a_ForceNoNulls = Value
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
    End Set
  End Property
  ''<summary>This property allows you to SKIP ANY FIELD WRITE OPERATION in which teh field is null BEFORE TRIMMING PADDING AND NOT NO SINGLE QUOTES, CONVERT to FALSE, CONVERT to DATETIME</summary>
  Public Property SkipFieldIsBlank() As Integer
    Get
      Dim vRTN As Integer
      Try
        vRTN = CInt(a_SkipFieldKey)
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
      Return vRTN
    End Get
    Set(ByVal Value As Integer)
      Try
        ' Only field indexes up to Fields.Count - 1 are accepted, and a larger value is logged
        ' while the previous key stays.
        If Value > _IM.Setup.CurrentTable._primarySet.Count - 1 Then
          Throw New InvalidOperationException("There is no field key for value=" & Value.ToString & AppConstants.DefaultText)
        Else
          a_SkipFieldKey = CType(Value, IdxMem.eField)
        End If
      Catch ex As Exception
        Utilities.LogException(ex, String.Empty)
      End Try
    End Set
  End Property
End Class
