' Keeps one shared registry of string keys, each tagged with the hash code of the element that
' owns it, and hands out keys that no other element holds. GetNewKey registers a requested key for
' an element and drops that element's previous key; when another element already holds the name,
' it appends the smallest free numeric suffix. The RemoveKey overloads release entries, and every
' member locks the same dictionary. Option Compare Text makes the = and <> string tests below
' case-insensitive, while the dictionary itself and String.Equals compare ordinally.
Option Compare Text

Public NotInheritable Class Enumerator

  Private Structure KeyType
    Public Key As String
    Public HashCode As Integer
    Public Sub New(ByVal v_Key As String, ByVal v_HashCode As Integer)
      Key = v_Key
      HashCode = v_HashCode
    End Sub
  End Structure
  ''' <summary>
  ''' Keyed by the exact key text. The value repeats the key and stores the owner's GetHashCode,
  ''' which is the only element identity the class uses, so two elements with equal hash codes count
  ''' as one owner.
  ''' </summary>
  Private Shared m_colKeys As New Dictionary(Of String, KeyType)

  Private Sub New()

  End Sub

  ''' <summary>
  ''' Example: Box is held by another element and Box2 is registered, so loop 2 collects 0 and 2,
  ''' the sorted sequence has a gap at 1, and Box1 is returned. With Box and Box1 present instead,
  ''' Box2 is returned.
  ''' </summary>
  Public Shared Function GetNewKey(ByVal v_OldKey As String, ByVal v_Test As BELSAZO.Element.BaseElement) As String
    SyncLock m_colKeys
      Try
        If v_Test Is Nothing Then Throw New BELSAZO.Exception.Exception(New System.Exception("Test Element not valorized!"))
        v_OldKey = Trim(v_OldKey)
        Dim strUKey As String = UCase(v_OldKey)
        Dim strNewKey As String = v_OldKey
        Dim lngLenKey As Integer = v_OldKey.Length
        Dim strElder As String = ""
        Dim bolSameHash As Boolean = False
        Dim bolFound As Boolean = False
        'for loop -------------------------------------------------------------
        For Each objKey As KeyType In m_colKeys.Values
          ' The scan sorts every record into one case. Another owner holding the name
          ' case-insensitively sets bolSameHash. A different key of the same owner becomes
          ' strElder, and the last one seen wins. An exact-case match of the same owner sets
          ' bolFound.
          If Not objKey.HashCode.Equals(v_Test.GetHashCode) Then
            'from here, any record is related to a different element
            If UCase(objKey.Key) = strUKey Then
              bolSameHash = True
            End If
          Else
            'any record is related to the same element
            If Not String.Equals(objKey.Key, strNewKey) Then
              'this element has different key
              strElder = objKey.Key
            Else
              bolFound = True
            End If
          End If
        Next
        'Try to delete older key-------------------------------------------
        If Not bolSameHash Then
          ' The name is free. If the element already owns exactly this key, nothing changes;
          ' otherwise its old key is released and the new one is stored.
          If Not bolFound Then
            If strElder <> "" Then
              RemoveKey(strElder)
            End If
            'add new key if is not present--------------------------------------
            m_colKeys.Add(strNewKey, New KeyType(strNewKey, v_Test.GetHashCode))
          End If
          Return strNewKey
        End If
        ' There is one slot more than there are keys, so after sorting at least one leading zero
        ' stays below the collected suffixes for loop 3 to compare with.
        Dim lngSeq(0 To m_colKeys.Count) As Integer
        Dim strChr As String
        Dim lngI As Integer = -1
        'for loop 2--------------------------------------------------
        For Each strKey As String In m_colKeys.Keys
          strChr = UCase(strKey)
          ' Keys that start with the requested name contribute their tail. The bare name counts as
          ' 0, and a tail that starts with a digit but fails conversion is dropped by the Catch.
          If Left(strChr, lngLenKey) = strUKey Then
            Dim lngLen As Integer = strChr.Length
            Dim strResult As String
            If lngLen <= lngLenKey Then
              strResult = "0"
            Else
              strResult = Right(strChr, lngLen - lngLenKey)
            End If
            'Test if the remaining chars are integer--------------------
            If Char.IsDigit(strResult(0)) Then
              Try
                lngI += 1
                ' A tail too large for Int32 is clamped to MaxValue - 1.
                If strResult > Int32.MaxValue Then
                  lngSeq(lngI) = Int32.MaxValue - 1
                Else
                  lngSeq(lngI) = CType(strResult, Int32)
                End If
              Catch
                lngI -= 1
                Continue For
              End Try
            End If
          End If
        Next
        ' The zero padding sorts first, leaving the lngI + 1 collected values at the end of the
        ' array.
        Array.Sort(Of Integer)(lngSeq)
        Dim bolInternalGap As Boolean = False
        'for loop 3------------------------------------------------
        Dim lngNumb As Integer
        Dim lngK As Integer
        ' Starts at the first collected value, whose left neighbour is padding (0). The first
        ' value that exceeds its predecessor by more than one marks a free number.
        For lngK = lngSeq.Length - lngI - 1 To lngSeq.Length - 1
          If lngSeq(lngK) > lngSeq(lngK - 1) + 1 Then
            lngNumb = lngSeq(lngK - 1) + 1
            bolInternalGap = True
            Exit For
          End If
        Next
        ' With no gap, the result is one past the largest collected value.
        If Not bolInternalGap Then
          If lngSeq.Length > 1 AndAlso lngI >= 0 Then
            lngNumb = lngSeq(lngSeq.Length - 1) + 1
          End If
        End If

        ' lngNumb stays 0 only when nothing was collected, and the name is then kept unchanged.
        If lngNumb > 0 Then strNewKey = v_OldKey & lngNumb.ToString
        If strElder <> "" Then RemoveKey(strElder)
        m_colKeys.Add(strNewKey, New KeyType(strNewKey, v_Test.GetHashCode))
        Return strNewKey
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End SyncLock
  End Function

  Public Shared Sub RemoveKey(ByVal v_Key As String)
    SyncLock m_colKeys
      m_colKeys.Remove(v_Key)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Removes v_Key when any registered record carries v_Test's hash code; that record need not be
  ''' the one stored under v_Key.
  ''' </summary>
  Public Shared Sub RemoveKey(ByVal v_Key As String, ByVal v_Test As BELSAZO.Element.BaseElement)
    SyncLock m_colKeys
      Dim bolFound As Boolean = False
      For Each objKey As KeyType In m_colKeys.Values
        If objKey.HashCode.Equals(v_Test.GetHashCode) Then
          bolFound = True
          Exit For
        End If
      Next
      If bolFound Then m_colKeys.Remove(v_Key)
    End SyncLock
  End Sub

End Class
