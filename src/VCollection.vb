' Keeps VTree children in a 1-based keyed list that can hold several children under one plain key,
' and can keep them ordered by key. Each child is found by its internal key: the plain key for the
' first child, or the plain key plus a counter suffix for later duplicates. VKeyCollection
' records, for each plain key with duplicates, its internal keys in order, so Item(key, n) can map
' the nth occurrence to an internal key. Sorted mode places children by binary search and moves
' them with ReIndex, which refuses to run while the sorted flag is set, so callers clear the flag
' around those moves.
Imports System.Collections.ObjectModel

Friend Class VCollection
	Inherits KeyedCollection(Of String, VTree)

	Private isSorted As Boolean
	Private allowDups As Boolean
	''' <summary>
	''' Only ever increases, so each suffix generated in this collection differs from the earlier
	''' ones, even after removals.
	''' </summary>
	Private childCounter As Integer
	''' <summary>
	''' Stays Nothing until a duplicate is first added, and is reset to Nothing when its last entry
	''' goes, so uses guard against Nothing.
	''' </summary>
	Private keys As VKeyCollection

	''' <summary>
	''' Gives the internal key for a duplicate: the plain key, "||", then the incremented counter.
	''' </summary>
	Private Function BuildInternalKey(ByVal key As String) As String
		childCounter += 1
		Return String.Format("{0}||{1:0,8:0000000#}", key, childCounter)
	End Function

	Public Sub New(ByVal sorted As Boolean, ByVal allowDuplicates As Boolean)
		isSorted = sorted
		allowDups = allowDuplicates
		childCounter = 0
		keys = Nothing
	End Sub

	Public Property Sorted() As Boolean
		Get
			Return isSorted
		End Get
		Set(value As Boolean)
			' Turning sorting on reorders the existing children at once; turning it off leaves the
			' current order.
			If Not isSorted And value Then Sort()
			isSorted = value
		End Set
	End Property

	Public Property AllowDuplicates() As Boolean
		Get
			Return allowDups
		End Get
		Set(value As Boolean)
			allowDups = value
		End Set
	End Property

	Public Sub ReKey(ByVal vt As VTree, ByVal newKey As String)
		Dim newinternalKey As String

		' Thrown before the Try, so an empty key reaches the caller unwrapped.
		If newKey.Length = 0 Then Throw New ArgumentException("Cannot assign a null key")
		Try
			' ChangeItemKey reads the item's current key through GetKeyForItem, so sInternalkey
			' must still hold the old key here and is updated only afterwards; an
			' ArgumentException here means newKey is already taken.
			ChangeItemKey(vt, newKey)
			' The old entry is dropped once the item has its new key, so the key list never keeps
			' an internal key the item no longer has, and a failed re-key leaves it as it was.
			If Not keys Is Nothing Then keys.Remove(vt.sKey, vt.sInternalkey)
			vt.sInternalkey = newKey
			' When keys is Nothing the lifted comparison gives Nothing, which If treats as false.
			If keys?.Exists(newKey) > 0 Then keys.Add(newKey, newKey)
		Catch ex As ArgumentException
			If allowDups Then
				newinternalKey = BuildInternalKey(newKey)
				ChangeItemKey(vt, newinternalKey)
				If Not keys Is Nothing Then keys.Remove(vt.sKey, vt.sInternalkey)
				' The first duplicate of a key registers the plain key first, so it counts as
				' occurrence 1.
				If keys Is Nothing Then keys = New VKeyCollection
				If keys.Exists(newKey) = 0 Then keys.Add(newKey, newKey)
				keys.Add(newKey, newinternalKey)
				vt.sInternalkey = newinternalKey
			Else
				' Without duplicates the error is rethrown, still as an ArgumentException.
				Throw New ArgumentException("Rekey error", ex)
			End If
		Catch ex As Exception
			Throw New Exception("Rekey error", ex)
		End Try
		' A new key can break key order, so a sorted collection is sorted again.
		If isSorted Then Sort()
	End Sub

	''' <summary>
	''' Moves vt to just before the child now at 1-based position newIndex and returns its new
	''' position. Moving toward the end subtracts one because removing vt shifts later children up:
	''' in A B C D E, moving B to 4 removes B, inserts at 0-based 2, gives A C B D E and returns 3.
	''' </summary>
	Public Function ReIndex(ByVal vt As VTree, ByVal newIndex As Integer) As Integer
		Dim currentIndex, targetIndex As Integer

		targetIndex = 0
		If isSorted Then Throw New InvalidOperationException("Cannot Reposition an element of a sorted collection")
		currentIndex = MyBase.IndexOf(vt) + 1
		If currentIndex > newIndex Then
			targetIndex = newIndex
		ElseIf currentIndex < newIndex Then
			targetIndex = newIndex - 1
		Else
			Return newIndex
		End If
		' RemoveItem and InsertItem take 0-based indexes and keep the keyed lookup in step.
		Me.RemoveItem(currentIndex - 1)
		Me.InsertItem(targetIndex - 1, vt)
		Return targetIndex
	End Function

	Default Public Overloads Property Item(ByVal index As Integer) As VTree
		Get
			Return MyBase.Item(index - 1)
		End Get
		Set(ByVal value As VTree)
			Dim old As VTree
			old = MyBase.Item(index - 1)
			' The replacement takes over the old child's keys, so the lookup entry and any
			' recorded key list still match it.
			value.sKey = old.sKey
			value.sInternalkey = old.sInternalkey
			MyBase.SetItem(index - 1, value)
		End Set
	End Property

	''' <summary>
	''' Occurrence 1 is the plain key if present, else the first recorded internal key; higher
	''' occurrences read entry index-1 of the key's list.
	''' </summary>
	Default Public Overloads Property Item(ByVal key As String, ByVal index As Integer) As VTree
		Get
			If index <= 0 Then Throw New IndexOutOfRangeException("The Index basis is 1")
			If index = 1 Then
				Try
					If Me.Contains(key) Then
						Return MyBase.Item(key)
					ElseIf Not keys Is Nothing Then
						' The plain-key child may have been removed while duplicates remain; entry
						' 0 is then the earliest remaining duplicate.
						If Me.Contains(keys.Item(key, 0)) Then
							Return MyBase.Item(keys.Item(key, 0))
						Else
							Throw New KeyNotFoundException("Path = '" & key & "'")
						End If
					End If
				Catch ex As Exception
					Throw New Exception("Item retrieval error", ex)
				End Try
			ElseIf Not keys Is Nothing Then
				Return MyBase.Item(keys.Item(key, index - 1))
			Else
				Throw New KeyNotFoundException("Path = '" & key & "'")
			End If
			' Reached when index is 1, the key is absent and no duplicates are recorded, so the
			' getter returns Nothing rather than throwing.
			Return Nothing
		End Get
		Set(ByVal value As VTree)
			Dim k As String
			If index <= 0 Then Throw New IndexOutOfRangeException("The Index basis is 1")
			If index = 1 Then
				Try
					If Me.Contains(key) Then
						' Uses the 1-based Item(index) setter, so the new child inherits the keys
						' of the one it replaces.
						Me.Item(Me.IndexOf(MyBase.Item(key))) = value
					Else
						If Not keys Is Nothing Then
							k = keys.Item(key, 0)
							Me.Item(Me.IndexOf(MyBase.Item(k))) = value
						Else
							Throw New KeyNotFoundException("Path = '" & key & "'")
						End If
					End If
				Catch ex As Exception
					Throw New Exception("Item Set Error", ex)
				End Try
			Else
				If Not keys Is Nothing Then
					k = keys.Item(key, index - 1)
					If Me.Contains(k) Then
						Me.Item(Me.IndexOf(MyBase.Item(k))) = value
						Exit Property
					End If
				End If
				Throw New KeyNotFoundException("Path = '" & key & "'")
			End If
		End Set
	End Property

	''' <summary>
	''' True if key is a child's internal key or a plain key with recorded duplicates.
	''' </summary>
	Public Overloads Function Exists(ByVal key As String) As Boolean
		Dim found As Boolean

		found = MyBase.Contains(key)
		If Not found AndAlso Not keys Is Nothing Then
			Return keys.Exists(key) > 0
		Else
			Return found
		End If
	End Function

	''' <summary>
	''' Turns every lookup error into Nothing.
	''' </summary>
	Public Function GetChild(ByVal key As String, ByVal index As Integer) As VTree
		Try
			Return Me.Item(key, index)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Binary search over 0-based positions minIndex..maxIndex (negative means the whole
	''' collection) for where key belongs by internal-key order; equal keys go after. With b d f e,
	''' e appended: middle 1 (d) sets low to 2, middle 2 (f) sets high to 2, so it returns 2.
	''' </summary>
	Private Function FindIndexForSortedKey(ByVal key As String, ByVal minIndex As Integer, ByVal maxIndex As Integer) As Integer
		Dim low, high, middle As Integer

		low = If(minIndex >= 0, minIndex, 0)
		high = If(maxIndex >= 0, maxIndex, Me.Count - 1)
		FindIndexForSortedKey = -1
		If high >= 0 Then
			While FindIndexForSortedKey < 0
				If low = high Then
					FindIndexForSortedKey = low
				ElseIf key.CompareTo(MyBase.Item(low).sInternalkey) < 0 Then
					FindIndexForSortedKey = low
				ElseIf key.CompareTo(MyBase.Item(high).sInternalkey) > 0 Then
					FindIndexForSortedKey = high + 1
				Else
					middle = (low + high) \ 2
                    If key.CompareTo(MyBase.Item(middle).sInternalkey) < 0 Then
                        high = middle
                    Else
                        low = middle + 1
                    End If
                End If
			End While
		Else
			' An empty collection inserts at 0.
			FindIndexForSortedKey = 0
		End If
	End Function

	''' <summary>
	''' Insertion sort: each child that is below its predecessor is moved into place among the
	''' ordered children before it.
	''' </summary>
	Private Sub Sort()
		Dim i As Integer
		Dim vt As VTree

		Dim sortflag As Boolean
		sortflag = isSorted
		' ReIndex rejects sorted collections, so the flag is cleared during the moves and restored
		' after.
		isSorted = False
		For i = 1 To Me.Count - 1
			vt = MyBase.Item(i)
			If vt.sInternalkey.CompareTo(MyBase.Item(i - 1).sInternalkey) < 0 Then
				' Adding 1 turns the 0-based slot into ReIndex's 1-based position; the target lies
				' before i, so ReIndex inserts exactly there.
				Me.ReIndex(vt, FindIndexForSortedKey(vt.sInternalkey, 0, i - 1) + 1)
			End If
		Next
		isSorted = sortflag
	End Sub

	Public Overloads Sub Add(ByVal item As VTree)
		Dim itemexists As Boolean

		If item.sKey.Length = 0 Then Throw New ArgumentException("Cannot assign a null key")
		Try
			' Must be set before MyBase.Add, since GetKeyForItem reads it.
			item.sInternalkey = item.sKey
			' Only the plain key is tested: if its child was removed but duplicates remain, the
			' new child takes the plain key again.
			itemexists = Me.Contains(item.sKey)
			If itemexists AndAlso allowDups Then 'need to "fix" prior elements if necessary
				If keys Is Nothing Then keys = New VKeyCollection
				If keys.Exists(item.sKey) = 0 Then keys.Add(item.sKey, item.sKey)
				item.sInternalkey = BuildInternalKey(item.sKey)
				MyBase.Add(item)
				keys.Add(item.sKey, item.sInternalkey)
			Else
				If itemexists Then
					Throw New ArgumentException("Duplicate keys not allowed for this object.")
				Else
					MyBase.Add(item)
					If Not keys Is Nothing Then
						' Records the returning plain key in the list its duplicates still use.
						If keys.Exists(item.sKey) > 0 Then
							keys.Add(item.sKey, item.sKey)
						End If
					End If
				End If
			End If
		Catch ex As ArgumentException
			item.sInternalkey = "" ' invalidate
			' The caller gets a general Exception that wraps the ArgumentException.
			Throw New Exception("Add Error", ex)
		End Try
		' The child was appended at the end; in the example above ReIndex(e, 3) turns b d f e into
		' b d e f.
		If isSorted Then
			isSorted = False
			Me.ReIndex(item, Me.FindIndexForSortedKey(item.sInternalkey, -1, -1) + 1)
			isSorted = True
		End If
	End Sub

	''' <summary>
	''' Appends then moves, so the item lands before the child now at that 1-based position.
	''' </summary>
	Public Sub InsertAt(ByVal index As Integer, ByVal item As VTree) 'for UnsortedCollection only
		If isSorted Then Throw New InvalidOperationException("Cannot arbitrarily position an element of a sorted collection")
		Me.Add(item)
		Me.ReIndex(item, index)
	End Sub

	Public Overloads Sub Remove(ByVal key As String, ByVal index As Integer)
		Dim child As VTree
		child = Me.Item(key, index)
		' Keys are unregistered only if the base removal succeeded.
		If MyBase.Remove(child) Then
			If Not keys Is Nothing Then
				keys.Remove(child.sKey, child.sInternalkey)
				If keys.Count = 0 Then keys = Nothing ' free up array space
			End If
		End If

	End Sub

	Public Overloads Sub Remove(ByVal index As Integer)
		Dim child As VTree
		child = Me.Item(index)
		If MyBase.Remove(child) Then
			If Not keys Is Nothing Then
				keys.Remove(child.sKey, child.sInternalkey)
				If keys.Count = 0 Then keys = Nothing ' free up array space
			End If
		End If

	End Sub

	Public Overloads Function IndexOf(ByVal item As VTree) As Integer
		' 1-based; a missing item gives 0.
		Return MyBase.IndexOf(item) + 1
	End Function

	Public Overloads Function IndexOf(ByVal key As String, ByVal index As Integer) As Integer
		Return Me.IndexOf(Me.Item(key, index))
	End Function

	''' <summary>
	''' Lookup is by internal key, so duplicates sharing a plain key stay distinct.
	''' </summary>
	Protected Overrides Function GetKeyForItem(ByVal item As VTree) As String
		Return item.sInternalkey
	End Function

End Class

''' <summary>
''' Maps each plain key to its internal keys in insertion order, the plain key itself first.
''' </summary>
Friend Class VKeyCollection
	Inherits KeyedCollection(Of String, VKeyList)

	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' How many internal keys are recorded for key; 0 if none.
	''' </summary>
	Default Public ReadOnly Property Exists(ByVal key As String) As Integer
		Get
			Try
				If Me.Contains(key) Then
					Return MyBase.Item(key).Count
				Else
					Return 0
				End If
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	Default Public ReadOnly Property Exists(ByVal key As String, ByVal subKey As String) As Boolean
		Get
			Try
				If Me.Contains(key) Then
					Return MyBase.Item(key).Contains(subKey)
				Else
					Return False
				End If
			Catch ex As Exception
				Return False
			End Try
		End Get
	End Property

	''' <summary>
	''' Here index is 0-based into the key's list; a miss gives String.Empty instead of an error.
	''' </summary>
	Public Overloads ReadOnly Property Item(ByVal key As String, ByVal index As Integer) As String
		Get
			Try
				If Me.Contains(key) Then
					Return MyBase.Item(key).Item(index)
				Else
					Return String.Empty
				End If
			Catch ex As Exception
				Return String.Empty
			End Try
		End Get
	End Property

	''' <summary>
	''' Returns Nothing on a miss, which Add and Remove test for.
	''' </summary>
	Public Overloads ReadOnly Property Item(ByVal key As String) As VKeyList
		Get
			Try
				If Me.Contains(key) Then
					Return MyBase.Item(key)
				Else
					Return Nothing
				End If
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property


	Public Sub Add(key As String, subKey As String)
		Dim item As VKeyList = Me.Item(key)

		If item Is Nothing Then
			item = New VKeyList(key)
			item.Add(subKey)
			MyBase.Add(item)
		ElseIf subKey = key Then
			' The plain key is occurrence 1, whenever it comes.
			item.Insert(0, subKey)
		Else
			item.Add(subKey)
		End If
	End Sub

	Public Sub Remove(key As String, subKey As String)
		Dim item As VKeyList = Me.Item(key)

		If item IsNot Nothing Then
			item.Remove(subKey)
			' An emptied list is dropped so Exists reports 0 again.
			If item.Count = 0 Then MyBase.Remove(key)
		End If
	End Sub

	Protected Overrides Function GetKeyForItem(item As VKeyList) As String
		Return item.Key
	End Function

End Class

''' <summary>
''' The ordered internal keys of one plain key, stored in VKeyCollection under that plain key.
''' </summary>
Friend Class VKeyList
	Inherits Collection(Of String)
	Public Sub New(ByVal key As String)
		MyBase.New()
		_Key = key
	End Sub
	Public ReadOnly Property Key() As String
End Class
