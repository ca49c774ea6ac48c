Imports System, System.Collections, System.Xml, System.Collections.Generic
Imports System.Text, System.Text.RegularExpressions, System.ComponentModel

Namespace Classes
	Public Class PDF

#Region "Constructors"

		Public Sub New()
		End Sub

		Public Sub New(ByVal Filename As String)
			Load(Filename)
		End Sub

#End Region

#Region "Members"

		Private _DocumentOutline As Outline = Nothing

#End Region

#Region "Properties"

		Public ReadOnly Property DocumentOutline() As Outline
			Get
				Return _DocumentOutline
			End Get
		End Property

#End Region

#Region "Methods"

		''' <summary>
		''' WebClient.DownloadString reads both a local file path and a URL as text, and
		''' UseDefaultCredentials sends the current Windows login to a server that asks for one. Any
		''' failure in the download or in the parsing is swallowed, so DocumentOutline keeps its
		''' earlier value, which is Nothing on a new instance.
		''' </summary>
		Public Sub Load(ByVal Filename As String)
			Dim wc As New System.Net.WebClient
			wc.UseDefaultCredentials = True
			Try
				LoadText(wc.DownloadString(Filename))
			Catch
			End Try
		End Sub

		''' <summary>
		''' Each call builds a new Outline from the raw PDF text and replaces the previous one.
		''' </summary>
		Public Sub LoadText(ByVal Text As String)
			_DocumentOutline = New Outline(Text)
		End Sub

#End Region

#Region "Outline"

		' outline includes all items and there child items
		Public Class Outline
			Inherits OutlineItem
			Implements IEnumerable(Of OutlineItem)

#Region "Constructors"

			Friend Sub New()
			End Sub

			''' <summary>
			''' The root of the tree is an OutlineItem whose Id stays -1. Its Data holds the PDF
			''' text from the outline dictionary onward, and its Items are the top-level entries.
			''' </summary>
			Friend Sub New(ByVal Text As String)
				Parse(Text)
			End Sub

#End Region

#Region "Members"

			''' <summary>
			''' Holds object headers such as "12 0 obj", lower-cased, in the order they match in the
			''' file. An item's Destination is an index into this list, so a position here is a page
			''' number counted from 0.
			''' </summary>
			Private _Pages As New List(Of String)

#End Region

#Region "Properties"

			Public ReadOnly Property Pages() As List(Of String)
				Get
					Return _Pages
				End Get
			End Property

#End Region

#Region "Methods"

			Public Sub Parse(ByVal Text As String)
				' Each match is a page object: its header, then "<<" within two characters, then
				' /Type /Page with no carriage return before it. The lookahead rejects /Pages, and
				' Singleline lets the match span line feeds.
				Dim reg As New Regex("(?'p'[0-9]+ 0 obj).{0,2}<<.{0,2}[^\r]*/Type.?/Page(?!s)", RegexOptions.Singleline)
				Dim m As Match = reg.Match(Text)
				' Clearing first means a repeated Parse rebuilds the page list instead of
				' appending to it.
				Pages.Clear()
				If m.Success Then
					While m.Success
						Pages.Add(m.Groups("p").Value.Trim.ToLower)
						m = m.NextMatch
					End While
				Else
					' This pattern runs only when the first one found nothing. Without Singleline,
					' "." stops at line feeds, so the header, /Type /Page and the closing ">>"
					' must share one line.
					reg = New Regex("(?'p'[0-9]+ 0 obj).{0,5}<<.*?/Type(?: )?/Page(?!s)[^\r]*>>")
					m = reg.Match(Text)
					While m.Success
						Pages.Add(m.Groups("p").Value.Trim.ToLower)
						m = m.NextMatch
					End While
				End If

				' Matches an outline dictionary written inline with its First and Last item
				' numbers. Data is cut to start at this match, so item objects are looked for only
				' from here to the end of the text.
				reg = New Regex("Outlines\/First (?'f'[0-9]+) 0 R/Last (?'l'[0-9]+) 0 R")
				m = reg.Match(Text)
				If m.Success Then
					Data = Text.Substring(m.Index) ' Text containing outline items
					Parse(CInt(m.Groups("f").Value), CInt(m.Groups("l").Value))
				Else
					' Otherwise the outline dictionary is referred to by number. The next pattern
					' finds that object, and its lookbehind stops 5 from matching inside 15. Null
					' characters are stripped from Data here. When neither form exists, the
					' outline stays empty.
					reg = New Regex("Outlines (?'i'[0-9]+) 0 R")
					m = reg.Match(Text)
					If m.Success Then
						reg = New Regex("(?<![0-9])" & m.Groups("i").Value & " 0 obj.{0,2}<<.*?First (?'f'.+?) 0 R.*?Last (?'l'.+?) 0 R.*?>>", RegexOptions.Singleline)
						m = reg.Match(Text)
						If m.Success Then
							Data = Text.Substring(m.Index).Replace(vbNullChar, "") ' Text containing outline items
							Parse(CInt(m.Groups("f").Value), CInt(m.Groups("l").Value))
						End If
					End If
				End If
			End Sub

			''' <summary>
			''' Tries every object number from First to Last as a top-level item. Each OutlineItem
			''' built here parses its own children recursively. It also queues siblings that it
			''' reaches through /Prev or /Next outside this range into InsertPrev and InsertNext.
			''' </summary>
			Private Sub Parse(ByVal Start As Integer, ByVal Finish As Integer)
				Range.Clear()
				' Range holds exactly two numbers, and child items compare candidate numbers
				' against Owner.Range(0) and Owner.Range(1).
				Range.Add(Start)
				Range.Add(Finish)
				' The numbers between First and Last hold nested items too. Only items with the
				' same /Parent as the first one are top-level; each nested item is listed by its parent.
				Dim top As String = Nothing
				Dim parent As New Regex("/Parent ?[0-9]+ 0 R")
				For i = Range(0) To Range(1)
					' If an item fails to build, its number is skipped and the loop goes on.
					Try
						Dim item As New OutlineItem(i, Me, Me)
						If top Is Nothing AndAlso item.ItemData <> "" Then top = parent.Match(item.ItemData).Value
						If item.Title.Trim <> "" AndAlso parent.Match(item.ItemData).Value = top Then
							Items.Add(item)
						End If
					Catch
					End Try
					' After each number, queued siblings are moved in from the end of the queue,
					' and any whose Id is already in Items is skipped. A /Prev sibling goes just
					' before the last item, and a /Next sibling goes at the end. Example: item 10
					' has /Next 20 and item 20 has /Next 25. Item 20 queues 25 while it is being
					' built, and then 10 queues 20. Draining from the end therefore appends 20 and
					' then 25.
					While InsertPrev.Count > 0
						Dim Add As Boolean = True
						For Each t As OutlineItem In Items
							If t.Id = InsertPrev.Item(InsertPrev.Count - 1).Id Then
								Add = False
								Exit For
							End If
						Next
						If Add Then
							Items.Insert(Items.Count - 1, InsertPrev.Item(InsertPrev.Count - 1))
						End If
						InsertPrev.RemoveAt(InsertPrev.Count - 1)
					End While
					While InsertNext.Count > 0
						Dim Add As Boolean = True
						For Each t As OutlineItem In Items
							If t.Id = InsertNext.Item(InsertNext.Count - 1).Id Then
								Add = False
								Exit For
							End If
						Next
						If Add Then
							Items.Add(InsertNext.Item(InsertNext.Count - 1))
						End If
						InsertNext.RemoveAt(InsertNext.Count - 1)
					End While
				Next
			End Sub

#End Region

#Region "IEnumerable(Of OutlineItem)"

			''' <summary>
			''' Enumerates only the top-level items; children are reached through each item's Items.
			''' </summary>
			Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of OutlineItem) Implements System.Collections.Generic.IEnumerable(Of OutlineItem).GetEnumerator
				Return Items.GetEnumerator
			End Function

			Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
				Return Items.GetEnumerator
			End Function

#End Region

		End Class

#End Region

#Region "OutlineItem"

		Public Class OutlineItem
			' A single item in the outline

#Region "Constructors"

			Friend Sub New()
			End Sub

			''' <summary>
			''' Builds and parses at once. Every item shares its owner's Data, so all lookups run
			''' over the same outline text. Siblings starts with the item's own Id.
			''' </summary>
			Friend Sub New(ByVal Id As Integer, ByVal Owner As OutlineItem, ByVal Outline As Outline)
				_Id = Id
				Siblings.Add(_Id)
				_Owner = Owner
				_Outline = Outline
				_Data = Owner.Data
				Parse()
			End Sub

			''' <summary>
			''' Used for siblings reached through /Prev or /Next. The copied list holds every number
			''' already visited along that chain, so a chain never revisits a number and cannot
			''' loop.
			''' </summary>
			Friend Sub New(ByVal Id As Integer, ByVal Owner As OutlineItem, ByVal Outline As Outline, ByVal Siblings As List(Of Integer))
				_Siblings.AddRange(Siblings)
				_Id = Id
				If Not Me.Siblings.Contains(_Id) Then Me.Siblings.Add(_Id)
				_Owner = Owner
				_Outline = Outline
				_Data = Owner.Data
				Parse()
			End Sub

#End Region

#Region "Members"

			''' <summary>
			''' Stays -1 for the root Outline, whose own Parse never sets it.
			''' </summary>
			Private _Id As Integer = -1
			Private _Items As New List(Of OutlineItem)
			Private _Title As String = ""
			Private _Data As String = ""
			Private _ItemData As String = ""
			Private _Destination As String = ""

			Private _Owner As OutlineItem = Nothing
			Private _Outline As Outline = Nothing
			''' <summary>
			''' These two lists hold sibling items found by this item's children. They wait here
			''' until this item's loop moves them into Items.
			''' </summary>
			Private _InsertPrev As New List(Of OutlineItem)
			Private _InsertNext As New List(Of OutlineItem)
			Private _Siblings As New List(Of Integer)
			''' <summary>
			''' Holds this item's First and Last child numbers, so it has either two entries or
			''' none.
			''' </summary>
			Private _Range As New List(Of Integer)
#End Region

#Region "Properties"

			Public ReadOnly Property Id() As Integer
				Get
					Return _Id
				End Get
			End Property

			Public ReadOnly Property Items() As List(Of OutlineItem)
				Get
					Return _Items
				End Get
			End Property

			Public ReadOnly Property Title() As String
				Get
					Return _Title
				End Get
			End Property

			Protected Property Data() As String
				Get
					Return _Data
				End Get
				Set(ByVal value As String)
					_Data = value
				End Set
			End Property

			Public ReadOnly Property ItemData() As String
				Get
					Return _ItemData
				End Get
			End Property

			Public ReadOnly Property Destination() As String
				Get
					Return _Destination
				End Get
			End Property

			Public ReadOnly Property Owner() As OutlineItem
				Get
					Return _Owner
				End Get
			End Property

			Public ReadOnly Property Outline() As Outline
				Get
					Return _Outline
				End Get
			End Property

			Protected ReadOnly Property InsertPrev() As List(Of OutlineItem)
				Get
					Return _InsertPrev
				End Get
			End Property

			Protected ReadOnly Property InsertNext() As List(Of OutlineItem)
				Get
					Return _InsertNext
				End Get
			End Property

			Public ReadOnly Property Siblings() As List(Of Integer)
				Get
					Return _Siblings
				End Get
			End Property

			Public ReadOnly Property Range() As List(Of Integer)
				Get
					Return _Range
				End Get
			End Property

#End Region

#Region "Methods"

			''' <summary>
			''' If neither pattern matches, every property keeps its empty default, and the callers
			''' drop the item because its title is blank.
			''' </summary>
			Private Sub Parse()
				Const destEntry As String = "Dest(?: )?(?:\(|\[)(?'d'[^\)\]]+?)(?:\)|(?:\/[^\r\n]*?\]))[^\r\n]*?"

				Dim m As Match
				' The first pattern expects the whole dictionary on one line. The Title is in
				' parentheses and ends at the first unescaped ")". An optional Dest may come
				' before or after it, and endobj must follow ">>" within two characters.
				Dim r As Regex = New Regex("(?<![0-9])" & _Id.ToString & " 0 obj.{0,2}<<[^\r\n]*?(?:" & destEntry & ")?Title(?: )?\((?'t'.+?)(?<!\\)\)(?:" & destEntry & ")?[^\r\n]*?>>.{0,2}endobj", RegexOptions.Singleline)

				m = r.Match(Data)
				If Not m.Success Then
					Const destOrActionEntry As String = "(?:(?:Dest(?: )?(?:\(|\[)(?'d'[^\)\]]+?)(?:\)|(?:\/[^>]*\])))|(?:A(?'d'[^>]+)))[^>]*?"
					' This fallback lets the dictionary span lines, since [^>] replaces [^\r\n],
					' and it does not require endobj. An /A action may stand in place of Dest, in
					' which case its text up to the next ">" is captured as d.
					r = New Regex("(?<![0-9])" & _Id.ToString & " 0 obj.{0,2}<<[^>]*?(?:" & destOrActionEntry & ")?Title(?: )?\((?'t'.+?)(?<!\\)\).{0,3}[^>]*?(?:" & destOrActionEntry & ")?>>", RegexOptions.Singleline)
					m = r.Match(Data)
				End If

				If m.Success Then
					_ItemData = m.Value
					_Title = m.Groups("t").Value.Replace("\(", "(").Replace("\)", ")")
					' For titles with this escape prefix, the prefix is removed, then every \000,
					' then every single backslash; for example \000C\000h becomes Ch.
					If _Title.StartsWith("\376\377") Then
						r = New Regex("(?<!\\)\\")
						_Title = _Title.Replace("\376\377", "").Replace("\000", "").Replace("Cont &", "Cont ...")
						_Title = r.Replace(_Title, "")
					ElseIf _Title.StartsWith("þÿ") Then 'Some PDF Docs have those characters for some reason.
						_Title = _Title.Replace("þÿ", "")
					End If
					_Title = _Title.Replace(vbCr, "").Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbVerticalTab, "")
					' d is either an object reference such as "12 0 r" or a plain number; the code
					' below turns it into a page index.
					_Destination = m.Groups("d").Value.Trim.ToLower
					Dim p As Integer = -1
					' A plain number is used as the page index itself. Integer.TryParse sets p to
					' 0 when it fails, so a destination that nothing below resolves ends as page
					' 0.
					If Not Integer.TryParse(_Destination, p) Then
						' A reference "N 0 r" becomes "N 0 obj", the form stored in Pages. If that
						' entry is a page, its index is the result.
						If Outline.Pages.IndexOf(_Destination.Replace("r", "obj")) = -1 Then
							' If it is not a page, the text is looked for as a name in parentheses
							' right after an R and followed by an object number. That object's
							' first array entry before "/" is then taken as the page reference.
							r = New Regex("R\([^\)]*?" & Regex.Escape(_Destination.Replace("r", "obj")) & "[^\)]*?\)(?'d'[0-9]+) 0", RegexOptions.IgnoreCase)
							m = r.Match(Data)
							If m.Success Then
								r = New Regex("(?<![0-9])" & m.Groups("d").Value.Trim & " 0 obj.{0,2}<<[^\[]*?\[(?'p'[^/]+?)/", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
								m = r.Match(Data)
								If m.Success Then
									If Outline.Pages.IndexOf(m.Groups("p").Value.ToLower.Replace("r", "obj")) <> -1 Then
										p = Outline.Pages.IndexOf(m.Groups("p").Value.ToLower.Replace("r", "obj"))
									ElseIf Not Integer.TryParse(_Destination, p) Then
										p = 0
									End If
								End If
							Else
								' If no such name exists, the destination is read as an object
								' whose own dictionary holds /D[page ...].
								r = New Regex("(?<![0-9])" & Regex.Escape(_Destination.Replace("r", "obj")) & ".{0,2}<<[^>]*?/D\[(?'p'[^/]+)/", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
								m = r.Match(Data)
								If m.Success Then
									If Outline.Pages.IndexOf(m.Groups("p").Value.ToLower.Replace("r", "obj").Trim) <> -1 Then
										p = Outline.Pages.IndexOf(m.Groups("p").Value.ToLower.Replace("r", "obj").Trim)
									ElseIf Not Integer.TryParse(_Destination, p) Then
										p = 0
									End If
								End If
							End If
						Else
							p = Outline.Pages.IndexOf(_Destination.Replace("r", "obj"))
						End If
					End If
					' Destination always ends as a decimal page index in text form.
					_Destination = p.ToString

					' Reads the bounds of the children; the second pattern allows line breaks
					' between First and Last.
					r = New Regex("First (?'f'.+?) 0 R[^\r]*Last (?'l'.+?) 0 R")
					m = r.Match(ItemData)
					If Not m.Success Then
						r = New Regex("First (?'f'.+?) 0 R[^>]*Last (?'l'.+?) 0 R")
						m = r.Match(ItemData)
					End If

					If m.Success Then
						Range.Clear()
						Try
							Range.Add(CInt(m.Groups("f").Value))
							Range.Add(CInt(m.Groups("l").Value))
							' A number that fails is skipped by the inner Try. A bound that is not
							' a number ends child collection through the outer Try, and children
							' already added are kept.
							For i = Range(0) To Range(1)
								Try
									If Not Siblings.Contains(i) Then
										' A number inside the owner's range is taken only when its /Parent is this item.
										If Owner.Range(0) > i OrElse Owner.Range(1) < i OrElse Regex.IsMatch(Data, "(?<![0-9])" & i & " 0 obj(?:(?!endobj).)*?/Parent ?" & _Id & " 0 R", RegexOptions.Singleline) Then
											Dim item As New OutlineItem(i, Me, Me.Outline)
											If item.Title.Trim <> "" Then
												Items.Add(item)
											End If
										End If
									End If
								Catch
								End Try
								' Drains the queues the same way as Outline's Parse, for siblings
								' that this item's children queued.
								While InsertPrev.Count > 0
									Dim Add As Boolean = True
									For Each t As OutlineItem In Items
										If t.Id = InsertPrev.Item(InsertPrev.Count - 1).Id Then
											Add = False
											Exit For
										End If
									Next
									If Add Then
										Items.Insert(Items.Count - 1, InsertPrev.Item(InsertPrev.Count - 1))
									End If
									InsertPrev.RemoveAt(InsertPrev.Count - 1)
								End While
								While InsertNext.Count > 0
									Dim Add As Boolean = True
									For Each t As OutlineItem In Items
										If t.Id = InsertNext.Item(InsertNext.Count - 1).Id Then
											Add = False
											Exit For
										End If
									Next
									If Add Then
										Items.Add(InsertNext.Item(InsertNext.Count - 1))
									End If
									InsertNext.RemoveAt(InsertNext.Count - 1)
								End While
							Next
						Catch
						End Try
					End If

					' A /Prev sibling is followed only when it lies outside the owner's range,
					' because the owner's own loop already reaches numbers inside it. The sibling
					' is built with the owner as its owner and queued for the owner to insert.
					r = New Regex("Prev (?'p'.+?) 0 R", RegexOptions.IgnoreCase)
					m = r.Match(ItemData)
					If m.Success AndAlso Not Owner Is Nothing Then
						Try
							Dim prev As Integer = CInt(m.Groups("p").Value)
							If Not Siblings.Contains(prev) Then
								If Owner.Range(0) > prev OrElse Owner.Range(1) < prev Then
									Siblings.Add(prev)
									Dim item As New OutlineItem(prev, Owner, Me.Outline, Siblings)
									Owner.InsertPrev.Add(item)
								End If
							End If
						Catch
						End Try
					End If
					' A /Next sibling is handled the same way, and the owner appends it after the
					' number it is currently processing.
					r = New Regex("Next (?'n'.+?) 0 R", RegexOptions.IgnoreCase)
					m = r.Match(ItemData)
					If m.Success AndAlso Not Owner Is Nothing Then
						Try
							Dim n As Integer = CInt(m.Groups("n").Value)
							If Not Siblings.Contains(n) Then
								If Owner.Range(0) > n OrElse Owner.Range(1) < n Then
									Siblings.Add(n)
									Dim item As New OutlineItem(n, Owner, Me.Outline, Siblings)
									Owner.InsertNext.Add(item)
								End If
							End If
						Catch
						End Try
					End If
				End If
			End Sub

#End Region

		End Class

#End Region

	End Class
End Namespace
