Imports System, System.Collections, System.Xml, System.IO
Imports System.Text, System.Text.RegularExpressions, System.ComponentModel, System.Runtime.Serialization
Imports System.IO.Compression, System.Runtime.Serialization.Formatters.Binary

Namespace Classes
	''' <summary>
	''' Wraps an object in one XML element: BinaryFormatter writes the object, and the bytes are
	''' Base64-encoded and placed in a CDATA section. Reading goes through XMLSerializerBinder,
	''' which limits the types that get created.
	''' </summary>
	<Serializable()> _
	Public Class XMLSerializer(Of T)

#Region "Constructors"

		Public Sub New()
		End Sub

		Public Sub New(ByVal Graph As T)
			_Graph = Graph
		End Sub

#End Region

#Region "Members"

		''' <summary>
		''' Defaults to Me, so a class deriving from this one serializes itself; the constructor
		''' that takes Graph replaces it.
		''' </summary>
		Private _Graph As Object = Me
		''' <summary>
		''' This raw text is inserted into the root tag by ToXML, so it must already be valid
		''' attribute syntax.
		''' </summary>
		Protected _AddtionalAttibutes As String = ""

#End Region

#Region "Methods"

		''' <summary>
		''' Encoding.ASCII turns each non-ASCII character into "?". The gzip stream is closed before
		''' ToArray so that its final block reaches ms.
		''' </summary>
		Public Shared Function Compress(ByVal Data As String) As String
			Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Data)
			Dim ms As New MemoryStream
			Dim gzs As New System.IO.Compression.GZipStream(ms, CompressionMode.Compress)
			gzs.Write(bytes, 0, bytes.Length)
			gzs.Close()
			bytes = ms.ToArray
			Return Convert.ToBase64String(bytes)
		End Function

		''' <summary>
		''' Returns bytes rather than text, reading in chunks of 100,000 bytes until Read returns 0.
		''' Any failure, such as bad Base64 or bad gzip data, returns Nothing.
		''' </summary>
		Public Shared Function Decompress(ByVal Data As String) As Byte()
			Try
				Dim b() As Byte = Convert.FromBase64String(Data)
				Dim msi As New MemoryStream
				msi.Write(b, 0, b.Length)
				msi.Seek(0, SeekOrigin.Begin)
				Dim mso As New MemoryStream
				Dim gzs As New GZipStream(msi, CompressionMode.Decompress)
				Dim count As Integer
				b = New Byte(99999) {}
				count = gzs.Read(b, 0, b.Length)
				Do While (count > 0)
					mso.Write(b, 0, count)
					count = gzs.Read(b, 0, b.Length)
				Loop
				gzs.Close()
				b = mso.ToArray
				Return b
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

#Region "Load/Save File"

		''' <summary>
		''' Writes the text from ToXML, replacing any existing file.
		''' </summary>
		Public Sub Save(ByVal f As String)
			File.WriteAllText(f, ToXML)
		End Sub

		' Opens file with graph and returns it
		Public Shared Function Load(ByVal f As String) As T
			' Any failure to read the file or its content returns Nothing, the default of T,
			' instead of throwing.
			Dim ret As T = Nothing
			Dim xd As New XmlDocument
			Try
				xd.Load(f)
				ret = FromXML(xd.DocumentElement())
			Catch
			Finally
				xd = Nothing
				GC.Collect()
			End Try
			Return ret
		End Function

#End Region

#Region "XML"

		''' <summary>
		''' Produces &lt;TypeName z="false" ...&gt;&lt;![CDATA[ base64 ]]&gt;  &lt;/TypeName&gt;.
		''' There is no compressed attribute, so FromXML(String) reads it as plain Base64. The graph
		''' and everything it references must be serializable, and a Nothing graph writes no object.
		''' </summary>
		Public Overridable Function ToXML() As String
			Dim ms As New MemoryStream
			Dim bf As New BinaryFormatter
			If Not _Graph Is Nothing Then bf.Serialize(ms, _Graph)
			ms.Seek(0, SeekOrigin.Begin)
			Dim xml As String = "<" & GetType(T).Name & " z=""false"" " & _AddtionalAttibutes & "><![CDATA[ " & Convert.ToBase64String(ms.GetBuffer()) & "]]>  </" & GetType(T).Name & ">"
			ms.Close()
			ms.Dispose()
			GC.Collect()
			Return xml
		End Function

		Public Shared Function FromXML(ByVal xml As XmlNode) As T
			Dim ret As T = Nothing
			If Not xml Is Nothing Then
				Try
					Dim ms As New MemoryStream
					' InnerText is the CDATA content, and Convert.FromBase64String skips the
					' spaces around it. A Nothing node returns Nothing, and errors are rethrown.
					Dim b() As Byte = Convert.FromBase64String(xml.InnerText)
					ms.Write(b, 0, b.Length)
					ms.Seek(0, SeekOrigin.Begin)
					Dim f As New BinaryFormatter
					f.Binder = New XMLSerializerBinder
					ret = f.Deserialize(ms)
				Catch ex As Exception
					Throw ex
				End Try
			End If
			GC.Collect()
			Return ret
		End Function
		Public Shared Function FromXML(ByVal xml As String) As T
			Dim ret As T = Nothing
			Try
				' A compressed="true" attribute anywhere in the text selects Decompress instead of
				' plain Base64.
				Dim isCompressed As Boolean = System.Text.RegularExpressions.Regex.Match(xml, "compressed\=""true""", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Success
				' When a CDATA section is present, only its content is decoded; otherwise the
				' whole string is the payload.
				Dim m As Match = System.Text.RegularExpressions.Regex.Match(xml, "\<\!\[CDATA\[ ?(?'c'.*?)\]\]\>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
				If m.Success Then
					xml = m.Groups("c").Value
				End If
				Dim ms As New MemoryStream
				Dim b() As Byte = Nothing
				Dim c As Integer = 0
				Do
					Try
						If isCompressed Then
							b = Decompress(xml)
						Else
							b = Convert.FromBase64String(xml)
						End If
						Exit Do
					Catch ex As Exception
						' When the exception message mentions an invalid length, one more "=" is
						' appended and decoding is retried, up to 2000 times. A 22-character
						' string fails, becomes 23 characters and fails again, then decodes at 24
						' with "==". Any other error is rethrown.
						If ex.Message.ToLower.Contains("invalid length") AndAlso c < 2000 Then
							c += 1
							xml += "="
						Else
							Throw ex
						End If
					End Try
				Loop
				ms.Write(b, 0, b.Length)
				ms.Seek(0, SeekOrigin.Begin)
				Dim f As New BinaryFormatter
				f.Binder = New XMLSerializerBinder
				ret = f.Deserialize(ms)
			Catch ex As Exception
				Throw ex
			End Try
			GC.Collect()
			Return ret
		End Function

#End Region

#End Region

	End Class

	''' <summary>
	''' Maps each type name found in the stream to a Type and throws for any type that Allowed
	''' rejects, so reading creates only accepted types.
	''' </summary>
	<Serializable()> _
	Public Class XMLSerializerBinder
		Inherits SerializationBinder

		' Only the types these files hold are read: the project's own, enums, and the framework's
		' values, pictures and collections that its classes keep.
		Private Shared ReadOnly _Allowed() As String = {"System.Object", "System.String", "System.DateTime", "System.TimeSpan", "System.Guid", "System.Decimal", _
			"System.Collections.Generic.List`1", "System.Collections.Generic.Dictionary`2", "System.Collections.Generic.KeyValuePair`2", _
			"System.Collections.Generic.GenericEqualityComparer`1", "System.Collections.Generic.ObjectEqualityComparer`1", "System.Collections.Generic.EnumEqualityComparer`1", _
			"System.Drawing.Image", "System.Drawing.Bitmap", "System.Drawing.Font", "System.Drawing.Color", "System.Drawing.Point", "System.Drawing.PointF", "System.Drawing.Size", "System.Drawing.SizeF", _
			"System.Drawing.Rectangle", "System.Drawing.RectangleF", "System.Windows.Forms.Padding", "System.Windows.Forms.Cursor"}

		Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
			' An event handler is read back by the project's own reader of it (XMLSerializerDelegate).
			Select Case typeName
				Case "System.DelegateSerializationHolder" : Return GetType(XMLSerializerDelegate)
				Case "System.DelegateSerializationHolder+DelegateEntry" : Return GetType(XMLSerializerDelegate.Entry)
				Case "System.Reflection.MemberInfoSerializationHolder" : Return GetType(XMLSerializerDelegate.Method)
			End Select
			' An unresolved or rejected type stops the whole read with a SerializationException.
			Dim ret As Type = ParseType(typeName & ", " & assemblyName)
			If ret Is Nothing OrElse Not Allowed(ret) Then Throw New SerializationException("The type " & typeName & " is not one these files hold.")
			Return ret
		End Function

		''' <summary>
		''' Arrays are judged by their element type, and generics by every type argument and then by
		''' their definition. List(Of String) passes because String is listed and its definition's
		''' FullName is System.Collections.Generic.List`1. Primitives, enums and any type from this
		''' project's assembly always pass.
		''' </summary>
		Private Shared Function Allowed(ByVal t As Type) As Boolean
			If t.IsArray Then Return Allowed(t.GetElementType)
			If t.IsGenericType AndAlso Not t.GetGenericArguments.All(AddressOf Allowed) Then Return False
			If t.IsGenericType Then t = t.GetGenericTypeDefinition
			Return t.IsPrimitive OrElse t.IsEnum OrElse t.Assembly Is GetType(XMLSerializerBinder).Assembly OrElse Array.IndexOf(_Allowed, t.FullName) >= 0
		End Function

		''' <summary>
		''' The regex finds the innermost bracket groups, which are the generic arguments. Each one
		''' is resolved recursively and written back as its assembly-qualified name, so that
		''' Type.GetType can read the outer name.
		''' </summary>
		Private Function ParseType(ByVal t As String) As Type
			Dim ret As Type = Nothing
			Dim reg As New Regex("\[[^\]\[]+\]", RegexOptions.IgnoreCase Or RegexOptions.Singleline) ' look for subtypes
			Dim m As Match = reg.Match(t)
			While m.Success
				Dim subt As String = m.Value
				If subt <> t.Trim Then
					t = t.Replace(subt, "[" & ParseType(subt).AssemblyQualifiedName & "]")
				End If
				m = m.NextMatch
			End While
			ret = Type.GetType(t)
			If ret Is Nothing Then
				Dim assq As String = ""
				' A lone bracketed argument such as "[Name, Assembly, ...]" is unwrapped and split
				' into a type name and an assembly name. If Type.GetType cannot find the bare
				' name, the loaded assemblies are searched for one whose full name matches.
				If t.LastIndexOf("[") = 0 Then
					t = t.Substring(1, t.Length - 2)
					assq = t.Substring(t.IndexOf(","c) + 1)
					t = t.Split(","c)(0)
					ret = Type.GetType(t)
					If ret Is Nothing Then
						For Each ass As System.Reflection.Assembly In System.AppDomain.CurrentDomain.GetAssemblies()
							If ass.FullName = assq.Trim Then
								ret = ass.GetType(t)
							End If
						Next
					End If
				End If
			End If
			Return ret
		End Function

	End Class

	''' <summary>
	''' Reads back an event handler that the project's classes hold, only where its handler type and
	''' its target are the project's own; the method is found by name on the target.
	''' </summary>
	<Serializable()> _
	Friend Class XMLSerializerDelegate
		Implements ISerializable, IObjectReference

		' The same members as the framework writes for each handler of the list.
		<Serializable()> _
		Friend Class Entry
			''' <summary>
			''' These names match the framework's entry, so BinaryFormatter fills the fields by
			''' name. delegateEntry links to the next handler of a multicast list and is Nothing at
			''' its end.
			''' </summary>
			Friend type, assembly As String
			Friend target As Object
			Friend targetTypeAssembly, targetTypeName, methodName As String
			Friend delegateEntry As Entry
		End Class

		' The handler's method as the framework writes it beside each entry; not read.
		<Serializable()> _
		Friend Class Method
			Implements ISerializable
			''' <summary>
			''' Accepts the data and discards it, so reading does not fail on it.
			''' </summary>
			Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			End Sub
			Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
			End Sub
		End Class

		Private _Info As SerializationInfo

		''' <summary>
		''' BinaryFormatter calls this while reading. The info is kept until GetRealObject, when the
		''' targets it names can be looked up.
		''' </summary>
		Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			_Info = info
		End Sub

		''' <summary>
		''' BinaryFormatter replaces this holder with the returned delegate. Each entry in the chain
		''' adds one handler, in order, through Delegate.Combine, which returns the first handler
		''' when ret is Nothing. The handler type is looked up in this project's assembly, and the
		''' target's type must come from that same assembly.
		''' </summary>
		Public Function GetRealObject(ByVal context As StreamingContext) As Object Implements IObjectReference.GetRealObject
			Dim ret As [Delegate] = Nothing
			Dim e As Entry = _Info.GetValue("Delegate", GetType(Entry))
			Do Until e Is Nothing
				' The entry names the target; the target itself is kept beside it under that name.
				Dim target As Object = If(e.target Is Nothing, Nothing, _Info.GetValue(e.target.ToString, GetType(Object)))
				Dim t As Type = GetType(XMLSerializerDelegate).Assembly.GetType(e.type)
				Dim tt As Type = If(target Is Nothing, GetType(XMLSerializerDelegate).Assembly.GetType(e.targetTypeName), target.GetType)
				If t Is Nothing OrElse tt Is Nothing OrElse tt.Assembly IsNot t.Assembly Then Throw New SerializationException("The handler " & e.targetTypeName & "." & e.methodName & " is not one these files hold.")
				' With no target the handler is a shared method found on the named type; otherwise
				' it is an instance method bound to the target.
				ret = [Delegate].Combine(ret, If(target Is Nothing, [Delegate].CreateDelegate(t, tt, e.methodName), [Delegate].CreateDelegate(t, target, e.methodName)))
				e = e.delegateEntry
			Loop
			Return ret
		End Function

		''' <summary>
		''' Adds nothing, since this type only stands in while reading.
		''' </summary>
		Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
		End Sub
	End Class

End Namespace
