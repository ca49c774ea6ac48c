Imports Microsoft.Win32
Imports System.IO
Imports System.Xml
Imports RalsaVia.Classes

''' <summary>
''' Caches the local client license and the shared license manager it points to, reloading each
''' after 20 minutes, and combines the two into one activation check with a single last-error value.
''' A client license is read from an encrypted file that names the shared license file and the key.
''' The manager is built from that path and key, and it may also come from the "[WebService]"
''' sentinel, which it fills from the licence web service. When the manager file says the license
''' has moved, GetManager unregisters this machine in the old file, rewrites the local client file
''' to name the new path, and then reloads both objects. The nested form shows the resulting status
''' and error details.
''' </summary>
Public Class Client

#Region " Variables "

	''' <summary>
	''' Cached shared license manager; the default midnight in _GotManagerAt marks that it has never
	''' been timestamped.
	''' </summary>
	Private Shared _Manager As ClientLicenseManager = Nothing
	Private Shared _GotManagerAt As DateTime = #12:00:00 AM#

	''' <summary>
	''' Cached local client license, read from [Shared].LicenseFilePath and refreshed together with
	''' _GotClientAt.
	''' </summary>
	Private Shared _Client As ClientLicense = Nothing
	Private Shared _GotClientAt As DateTime = #12:00:00 AM#

	''' <summary>
	''' The single open license info window, or Nothing; ShowLicenseInfo reuses it instead of
	''' opening a second one.
	''' </summary>
	Private Shared _frmLicenseInfo As Forms.frmClientLicenseInfo = Nothing

	''' <summary>
	''' Last error seen by any licensing path here; IsActivated, GetManager and callers through the
	''' ErrorInfo property all overwrite it.
	''' </summary>
	Private Shared _ErrorInfo As Exception = Nothing

#End Region

	''' <summary>
	''' Because AndAlso binds tighter than OrElse, this reloads when nothing is cached, or when a
	''' load time is set and at least 20 minutes have passed; for example, a load at 10:00 UTC is
	''' reused at 10:19 and reloaded at 10:20.
	''' </summary>
	Private Shared Function GetClient() As ClientLicense
		If(_Client Is Nothing OrElse _GotClientAt <> #12:00:00 AM# AndAlso DateTime.UtcNow.Subtract(_GotClientAt).TotalMinutes >= 20) Then
			_Client = New ClientLicense([Shared].LicenseFilePath)
			_GotClientAt = DateTime.UtcNow
		End If

		Return _Client
	End Function

	''' <summary>
	''' Builds the manager from the path and key held in the client license, using the same 20
	''' minute rule as GetClient, and follows a LicenseMovedTo redirect once per load.
	''' </summary>
	Private Shared Function GetManager() As ClientLicenseManager
		If(_Manager Is Nothing OrElse _GotManagerAt <> #12:00:00 AM# AndAlso DateTime.UtcNow.Subtract(_GotManagerAt).TotalMinutes >= 20) Then
			_Manager = New ClientLicenseManager(GetClient().LicenseFilePath, GetClient().LicenseKey)

			' A non-empty LicenseMovedTo means the shared file has been replaced by a redirect,
			' either to another file path or to "[WebService]".
			If(_Manager.LicenseMovedTo <> "") Then
				Try
					' Becomes False only if some installed client belongs to another machine,
					' which decides whether the old file is still worth rewriting.
					Dim noRemainingClients As Boolean = True

					For Each c As ClientLicense In _Manager.Clients
						If(c.Installed) Then
							If(c.SerialNumber <> [Shared].GetSerialNumber()) Then
								noRemainingClients = False
							Else
								' This machine's entry is unregistered in the old file; the loop
								' stops early only once another machine's installed client has
								' also been seen.
								c.Installed = False
								If(noRemainingClients = False) Then Exit For
							End If
						End If
					Next

					'Try to delete the old client license file and save a new one on the local machine
					Try
						' The old shared file is removed first and written again only if other
						' machines still hold installed clients, so a file left with no users
						' disappears.
						File.Delete(GetClient().LicenseFilePath)
					Catch
					End Try
					If(noRemainingClients = False) Then Call _Manager.SaveToFile(GetClient().LicenseFilePath)

					'Modify our license info
					Dim oldLicenseString As String = GetClient.SaveToXML().OuterXml
					GetClient().LicenseFilePath = _Manager.LicenseMovedTo
					' Reads the whole local file rather than re-saving the client, so any wrapping
					' element such as LicenseInfo around the client element is kept.
					Dim newLicenseString As String = Classes.[Shared].DecryptData(File.ReadAllBytes([Shared].LicenseFilePath))
					newLicenseString = newLicenseString.Replace(oldLicenseString, GetClient.SaveToXML.OuterXml)

					File.WriteAllBytes([Shared].LicenseFilePath, Classes.[Shared].EncryptData(newLicenseString))
				Catch ex As Exception
					_ErrorInfo = ex
				End Try

				' Clearing _Client makes the next GetClient read the rewritten local file, so the
				' rebuilt manager uses the new path; with "[WebService]" it loads from the web.
				_Client = Nothing
				_Manager = New ClientLicenseManager(GetClient().LicenseFilePath, GetClient().LicenseKey)
			End If

			_GotManagerAt = DateTime.UtcNow
		End If

		Return _Manager
	End Function

	''' <summary>
	''' Disposes the closed window and clears the reference so the next ShowLicenseInfo builds a new
	''' one.
	''' </summary>
	Private Shared Sub frmLicenseInfo_Closed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
		If(Not _frmLicenseInfo Is Nothing) Then
			Try
				_frmLicenseInfo.Dispose()
			Catch
			End Try
		End If
		_frmLicenseInfo = Nothing
	End Sub

#Region " Public Functions & Properties "

	''' <summary>
	''' Gets a value indicating whether this instance is information is valid
	''' </summary>
	''' <value>
	''' 	<c>true</c> if this instance is activated; otherwise, <c>false</c>.
	''' </value>
	''' <remarks></remarks>
	Public Shared ReadOnly Property IsActivated() As Boolean
		Get
			' Both halves must pass: the manager must be valid as a license and the client must
			' belong to this machine and be installed.
			Dim returnValue As Boolean = (GetManager().IsActivated AndAlso GetClient.IsActivated)

			' On failure the manager's error takes priority; the client's error is used only when
			' the manager itself is activated.
			If(returnValue = False) Then
				If(GetManager.IsActivated = False) Then
					_ErrorInfo = ClientLicenseManager.ErrorInfo
				Else
					_ErrorInfo = ClientLicense.ErrorInfo
				End If
			End If

			Return returnValue
		End Get
	End Property

	''' <summary>
	''' Returns information as to why IsActivated returned false
	''' </summary>
	''' <value></value>
	''' <returns>Returns an exception with information as to why IsActivated returned false, or else returns null/nothing if IsActivated returned true</returns>
	''' <remarks></remarks>
	Public Shared Property ErrorInfo() As Exception
		Get
			Return _ErrorInfo
		End Get
		Set(ByVal value As Exception)
			_ErrorInfo = value
		End Set
	End Property

	''' <summary>
	''' Gets the ClientLicense class, which contains information about the license
	''' </summary>
	Public Shared ReadOnly Property LicenseInfo() As ClientLicense
		Get
			Return GetClient()
		End Get
	End Property

	''' <summary>
	''' Gets the ClientLicenseManager class, which has information about the validity of the license
	''' </summary>
	''' <value>The client license manager.</value>
	''' <remarks></remarks>
	Public Shared ReadOnly Property ClientManager() As ClientLicenseManager
		Get
			Return GetManager()
		End Get
	End Property

	''' <summary>
	''' Displays the license information window.
	''' </summary>
	''' <remarks></remarks>
	Public Shared Sub ShowLicenseInfo()
		' An open window is restored from minimized and raised rather than duplicated.
		If(Not _frmLicenseInfo Is Nothing) Then
			_frmLicenseInfo.WindowState = System.Windows.Forms.FormWindowState.Normal
			_frmLicenseInfo.BringToFront()
		Else
			_frmLicenseInfo = New Forms.frmClientLicenseInfo()

			AddHandler _frmLicenseInfo.FormClosed, AddressOf frmLicenseInfo_Closed

			_frmLicenseInfo.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
			' SetFields runs before Show so the labels already reflect the current license state
			' when the window first appears.
			_frmLicenseInfo.SetFields()
			_frmLicenseInfo.Show()
		End If
	End Sub

#End Region

	''' <summary>
	''' Holds the shared license: seat count, expiry, key, redirect paths and the list of client
	''' entries, loaded from an encrypted XML file or from the web service when the path is
	''' "[WebService]".
	''' </summary>
	Public Class ClientLicenseManager

#Region " Variables "

		''' <summary>
		''' Chooses which IsActivated branch applies; set as soon as a file load starts, even if
		''' reading or decrypting then fails.
		''' </summary>
		Private _ConstructedFromFile As Boolean = False

		Private _SeatsAvailable As Integer = 0
		Private _Clients As New List(Of ClientLicense)
		Private _EndTime As DateTime = #12:00:00 AM#
		Private _LicenseMovedTo As String = ""
		Private _LicenseMovedFrom As String = ""
		Private _LicenseKey As String = ""

		Private _LastSuccessfullWebConnection As DateTime = #12:00:00 AM#
		''' <summary>
		''' Web licence data, fetched lazily by the WebLicenseInfo property and used only when the
		''' license was not read from a file.
		''' </summary>
		Private _WebLicenseInfo As GHOD_LicenceInfo = Nothing

		''' <summary>
		''' Shared across all managers, so every constructor clears it and the value reflects the
		''' most recently built or used instance.
		''' </summary>
		Private Shared _ErrorInfo As Exception = Nothing

#End Region

		''' <summary>
		''' Every other constructor chains here, so each load begins with no error recorded.
		''' </summary>
		Public Sub New()
			_ErrorInfo = Nothing
		End Sub

		Public Sub New(ByVal Filename As String, ByVal LicenseKey As String)
			Me.New()
			_LicenseKey = LicenseKey

			LoadFromFile(Filename)
		End Sub

		Public Sub New(ByVal Filename As String)
			Me.New()
			LoadFromFile(Filename)
		End Sub

		Public Sub New(ByVal XMLDoc As XmlDocument)
			Me.New()
			LoadFromXML(XMLDoc)
		End Sub

#Region " Public Functions & Properties "

		''' <summary>
		''' Gets or sets the number of seats available for this license (as of the last read from the web)
		''' </summary>
		''' <value>The seats available.</value>
		''' <remarks></remarks>
		Public Property SeatsAvailable() As Integer
			Get
				Return _SeatsAvailable
			End Get
			Set(ByVal value As Integer)
				_SeatsAvailable = value
			End Set
		End Property

		''' <summary>
		''' Gets the list of client licenses held by this license
		''' </summary>
		Public ReadOnly Property Clients() As List(Of ClientLicense)
			Get
				Return _Clients
			End Get
		End Property

		''' <summary>
		''' Gets or sets the time at which the licence expires
		''' </summary>
		''' <value>The end time.</value>
		''' <remarks></remarks>
		Public Property EndTime() As DateTime
			Get
				Return _EndTime
			End Get
			Set(ByVal value As DateTime)
				_EndTime = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the new file to which the license has been moved to
		''' </summary>
		''' <value>The license moved to.</value>
		''' <remarks></remarks>
		Public Property LicenseMovedTo() As String
			Get
				Return _LicenseMovedTo
			End Get
			Set(ByVal value As String)
				_LicenseMovedTo = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the original file from which this license has been moved from
		''' </summary>
		''' <value>The license moved from.</value>
		''' <remarks></remarks>
		Public Property LicenseMovedFrom() As String
			Get
				Return _LicenseMovedFrom
			End Get
			Set(ByVal value As String)
				_LicenseMovedFrom = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the licence key
		''' </summary>
		''' <value>The license key.</value>
		''' <remarks></remarks>
		Public Property LicenseKey() As String
			Get
				Return _LicenseKey
			End Get
			Set(ByVal value As String)
				_LicenseKey = value
			End Set
		End Property

		''' <summary>
		''' Returns information as to why IsActivated returned false
		''' </summary>
		''' <value></value>
		''' <returns>Returns an exception with information as to why IsActivated returned false, or else returns null/nothing if IsActivated returned true</returns>
		''' <remarks></remarks>
		Public Shared ReadOnly Property ErrorInfo() As Exception
			Get
				Return _ErrorInfo
			End Get
		End Property

		''' <summary>
		''' Gets a value indicating whether this instance is information is valid
		''' </summary>
		''' <value>
		''' 	<c>true</c> if this instance is activated; otherwise, <c>false</c>.
		''' </value>
		''' <remarks></remarks>
		Public ReadOnly Property IsActivated() As Boolean
			Get
				' File licenses are judged only on expiry and key; the web branch below also needs
				' fetched web data.
				If(_ConstructedFromFile = True) Then
					' The default DateTime is treated as no expiry; for example, an EndTime left
					' at 0001-01-01 matches New DateTime() and never expires, so only an empty key
					' fails.
					If(_EndTime.Subtract(DateTime.UtcNow).TotalMilliseconds <= 0 AndAlso _EndTime.ToString() <> New DateTime().ToString()) Then
						' An error message is assigned in both branches whatever the result, so
						' ErrorInfo holds the expiry or key message even when True is returned.
						_ErrorInfo = New Exception("The Licence expired on " & _EndTime.ToLongDateString.ToString)
					Else
						_ErrorInfo = New Exception("The Licence key '" & _LicenseKey & "' appears to be invalid")
					End If

					Return Not ((_EndTime.Subtract(DateTime.UtcNow).TotalMilliseconds <= 0 AndAlso _EndTime.ToString() <> New DateTime().ToString()) OrElse (_LicenseKey = ""))
				Else
					' The service reports failures inside CompanyName as "Error#" followed by the
					' text; Split(...)(1) takes the text after the first marker.
					If(Not _WebLicenseInfo Is Nothing AndAlso _WebLicenseInfo.CompanyName.StartsWith("Error#")) Then
						_ErrorInfo = New Exception("An error occurred when attempting to connect with the Licence server. The specific error that occurred was: " & Chr(13) & Split(_WebLicenseInfo.CompanyName, "Error#")(1))
					ElseIf(Not _WebLicenseInfo Is Nothing AndAlso _WebLicenseInfo.TotalDays = 0) Then
						_ErrorInfo = New Exception("The Licence expired on " & _WebLicenseInfo.TimeOutDate.ToLongDateString.ToString)
					End If

					' Fails when there is no web data, no remaining days, no key, or the company
					' is "(Unknown)".
					Return Not (_WebLicenseInfo Is Nothing OrElse _WebLicenseInfo.TotalDays = 0 OrElse _LicenseKey = "" OrElse _WebLicenseInfo.CompanyName = "(Unknown)")
				End If
			End Get
		End Property

		''' <summary>
		''' The last time we successfully connected to the WebService and retrieved the Client Licenses
		''' </summary>
		''' <value>The last successfull web connection.</value>
		''' <remarks></remarks>
		Public ReadOnly Property LastSuccessfullWebConnection() As DateTime
			Get
				Return _LastSuccessfullWebConnection
			End Get
		End Property

		''' <summary>
		''' Gets the licence information retrieved from the web service
		''' </summary>
		''' <value>The web license info.</value>
		''' <remarks></remarks>
		Public ReadOnly Property WebLicenseInfo() As GHOD_LicenceInfo
			Get
				' When connected, the service is asked only if nothing is cached or the cached
				' object's hash code matches a newly constructed instance; otherwise the data
				' comes from Manager.LicenseInformation.
				If(Manager.IsConnected) Then
					If( _
						(_WebLicenseInfo Is Nothing) OrElse _
						((Not _WebLicenseInfo Is Nothing) AndAlso _WebLicenseInfo.GetHashCode = New GHOD_LicenceInfo().GetHashCode)) Then
						Try
							_WebLicenseInfo = [Shared].ServiceRequest(Of GHOD_LicenceInfo).Return("GetInfoFromKey", LicenseKey)
							' Only a successful call updates the last connection time shown in the
							' info window tooltip.
							_LastSuccessfullWebConnection = DateTime.UtcNow
						Catch ex As Exception
							' A failed request leaves any previous web data in place and records
							' the exception.
							_ErrorInfo = ex
						End Try
					End If
				Else
					_WebLicenseInfo = Manager.LicenseInformation.WebLicenseInfo
				End If

				Return _WebLicenseInfo
			End Get
		End Property

		''' <summary>
		''' Gets the number of clients that are installed on this client
		''' </summary>
		''' <value>The installed clients.</value>
		''' <remarks></remarks>
		Public ReadOnly Property InstalledClients() As Integer
			Get
				' Null entries are skipped; with IgnoreInstalled set, every non-null entry counts
				' as installed.
				Dim returnValue As Integer = 0
				For Each c As ClientLicense In Clients
					If(Not c Is Nothing AndAlso c.Installed = True) Then
						returnValue += 1
					End If
				Next

				Return returnValue
			End Get
		End Property

		''' <summary>
		''' Reads attributes from the root element and appends the child ClientLicense elements;
		''' clients are added, not replaced, so loading twice duplicates them.
		''' </summary>
		Public Sub LoadFromXML(ByVal XMLDoc As XmlDocument)
			Try
				If(Not XMLDoc.DocumentElement Is Nothing) Then
					' Missing attributes keep the field defaults; LicenseKey and the two move
					' paths are also copied when present but empty.
					Dim seatsAvailableAttr As XmlAttribute = XMLDoc.DocumentElement.Attributes("SeatsAvailable")
					Dim dtExp As XmlAttribute = XMLDoc.DocumentElement.Attributes("EndTime")
					Dim licenseKeyAttr As XmlAttribute = XMLDoc.DocumentElement.Attributes("LicenseKey")
					Dim licenseMovedToAttr As XmlAttribute = XMLDoc.DocumentElement.Attributes("LicenseMovedTo")
					Dim licenseMovedFromAttr As XmlAttribute = XMLDoc.DocumentElement.Attributes("LicenseMovedFrom")
					Dim clientsNode As XmlNode = XMLDoc.DocumentElement.SelectSingleNode("Clients")

					If(Not seatsAvailableAttr Is Nothing AndAlso seatsAvailableAttr.Value <> "") Then
						' Relies on implicit string to Integer conversion; a non-numeric value
						' throws to the outer Catch, so EndTime, key, paths and clients after it
						' are not read.
						_SeatsAvailable = seatsAvailableAttr.Value
					End If

					If(Not dtExp Is Nothing AndAlso dtExp.Value <> "") Then
						Try
							' A date that fails to parse is ignored and the previous EndTime is
							' kept.
							_EndTime = DateTime.Parse(dtExp.Value)
						Catch
						End Try
					End If

					If(Not licenseKeyAttr Is Nothing) Then _LicenseKey = licenseKeyAttr.Value
					If(Not licenseMovedToAttr Is Nothing) Then _LicenseMovedTo = licenseMovedToAttr.Value
					If(Not licenseMovedFromAttr Is Nothing) Then _LicenseMovedFrom = licenseMovedFromAttr.Value

					If(Not clientsNode Is Nothing) Then
						For Each c As XmlNode In clientsNode.SelectNodes("ClientLicense")
							Me.Clients.Add(New ClientLicense(c))
						Next
					End If
				End If
			Catch ex As Exception
				_ErrorInfo = ex
			End Try
		End Sub

		''' <summary>
		''' Builds the root element with the same attribute names LoadFromXML reads, so a save and
		''' load round trip preserves the fields.
		''' </summary>
		Public Function SaveToXML() As XmlDocument
			Dim XMLDoc As New XmlDocument

			XMLDoc.InnerXml = "<ClientLicenseManager />"

			Dim seatsAvailableAttr As XmlAttribute = XMLDoc.CreateAttribute("SeatsAvailable")
			seatsAvailableAttr.Value = _SeatsAvailable.ToString

			XMLDoc.DocumentElement.Attributes.Append(seatsAvailableAttr)

			Dim dtExp As XmlAttribute = XMLDoc.CreateAttribute("EndTime")
			' Written with the current culture's format and read back with DateTime.Parse, so the
			' round trip expects the same culture on both machines.
			dtExp.Value = _EndTime.ToString
			XMLDoc.DocumentElement.Attributes.Append(dtExp)

			Dim licenseKeyAttr As XmlAttribute = XMLDoc.CreateAttribute("LicenseKey")
			licenseKeyAttr.Value = Me.LicenseKey
			XMLDoc.DocumentElement.Attributes.Append(licenseKeyAttr)

			Dim licenseMovedToAttr As XmlAttribute = XMLDoc.CreateAttribute("LicenseMovedTo")
			licenseMovedToAttr.Value = LicenseMovedTo
			XMLDoc.DocumentElement.Attributes.Append(licenseMovedToAttr)

			Dim licenseMovedFromAttr As XmlAttribute = XMLDoc.CreateAttribute("LicenseMovedFrom")
			licenseMovedFromAttr.Value = LicenseMovedFrom
			XMLDoc.DocumentElement.Attributes.Append(licenseMovedFromAttr)


			Dim clientsNode As XmlNode = XMLDoc.CreateElement("Clients")
			XMLDoc.DocumentElement.AppendChild(clientsNode)

			For Each c As ClientLicense In _Clients
				' Each client element is appended as text, which re-parses the Clients content on
				' every iteration.
				clientsNode.InnerXml &= c.SaveToXML.OuterXml
			Next

			Return XMLDoc
		End Function

		''' <summary>
		''' Encrypts the XML and replaces any existing file; returns False and stores the exception
		''' on any failure.
		''' </summary>
		Public Function SaveToFile(ByVal Filename As String) As Boolean
			Try
				Dim xmlString As String = SaveToXML.OuterXml

				Dim data() As Byte = Classes.[Shared].EncryptData(xmlString)
				' FileMode.Create truncates an existing file, so a shorter payload leaves no
				' trailing bytes from the old one.
				Dim fStream As New FileStream(Filename, FileMode.Create, FileAccess.Write)
				fStream.Write(data, 0, data.Length)
				fStream.Close()

				Return True
			Catch ex As Exception
				_ErrorInfo = ex
				Return False
			End Try
		End Function

		''' <summary>
		''' "[WebService]" is a path sentinel: seats, expiry and any LicencePath redirect come from
		''' the web data instead of a file.
		''' </summary>
		Public Sub LoadFromFile(ByVal Filename As String)
			If(Filename = "[WebService]") Then
				If(Not WebLicenseInfo Is Nothing) Then
					SeatsAvailable = WebLicenseInfo.SeatsLeft
					' Expiry is stored in UTC so the IsActivated comparison against
					' DateTime.UtcNow uses one time base.
					EndTime = WebLicenseInfo.TimeOutDate.ToUniversalTime()

					If(WebLicenseInfo.LicencePath <> "") Then
						' A LicencePath from the service becomes LicenseMovedTo, which makes
						' GetManager in the outer class follow it to a file again.
						LicenseMovedTo = WebLicenseInfo.LicencePath
					End If
				End If
			Else
				Try
					' Set before reading so even a missing or undecryptable file is judged by the
					' file rules and fails on the empty key.
					_ConstructedFromFile = True

					Dim _XMLString As String = Classes.[Shared].DecryptData(File.ReadAllBytes(Filename))

					Dim _XMLDoc As New XmlDocument
					' External entity and DTD resolution are switched off before the decrypted
					' text is parsed.
					_XMLDoc.XmlResolver = Nothing

					_XMLDoc.LoadXml(_XMLString)
					LoadFromXML(_XMLDoc)
				Catch ex As Exception
					_ErrorInfo = ex
				End Try
			End If
		End Sub

		''' <summary>
		''' Imports clients from the web into the license manager.
		''' </summary>
		''' <returns>Returns Success# followed by the number of licenses imported on success, or Error#0 on failure.</returns>
		''' <remarks></remarks>
		Public Function ImportLicensesFromWeb() As String
			Dim count As Integer = 0

			Try
				If(Manager.IsConnected) Then
					Dim result As String = ""

					result = [Shared].ServiceRequest(Of String).Return("GetClientLicensesAsString", LicenseKey)

					' The server copy is removed as soon as it has been fetched, before the text
					' is parsed here.
					[Shared].ServiceRequest.Call("RemoveClientLicenses", LicenseKey)

					Dim licensesAsXML As New XmlDocument()
					licensesAsXML.XmlResolver = Nothing
					' Unparseable text leaves DocumentElement as Nothing, so nothing is added and
					' the count stays 0.
					Try
						licensesAsXML.LoadXml(result)
					Catch
					End Try

					If(Not licensesAsXML.DocumentElement Is Nothing) Then
						' The count is every child node of the root, each of which is handed to
						' the ClientLicense XML constructor.
						count = licensesAsXML.DocumentElement.ChildNodes.Count

						For Each c As XmlNode In licensesAsXML.DocumentElement.ChildNodes
							Me.Clients.Add(New ClientLicense(c))
						Next
					End If

					licensesAsXML = Nothing

					GC.Collect()
				Else
					' Offline, the clients come from the cached web data held by
					' Manager.LicenseInformation.
					For Each c As GHOD_ClientLicence In Manager.LicenseInformation.WebLicenseInfo.ClientLicenceInfo
						Clients.Add(New ClientLicense(c))
						count += 1
					Next
					' Emptying the cached array keeps a repeated offline import from adding the
					' same clients again.
					Manager.LicenseInformation.WebLicenseInfo.ClientLicenceInfo = {}
				End If
			Catch ex As Exception
				_ErrorInfo = ex
				Return "Error#" & "0"
			End Try

			Return "Success#" & count.ToString()
		End Function

		''' <summary>
		''' Moves the license file to a new location
		''' </summary>
		''' <param name="OriginalPath">The original path of the license file.</param>
		''' <param name="NewPath">The new path where the license file should be put out.</param>
		''' <returns>Returns true when installed clients were moved successfully</returns>
		''' <remarks></remarks>
		Public Shared Function MoveLicenseFile(ByVal OriginalPath As String, ByVal NewPath As String) As Boolean
			' Cleared first so the check after loading the new path reflects only that load.
			_ErrorInfo = Nothing
			Dim licenseManager As New ClientLicenseManager(OriginalPath)

			Dim noClients As Boolean = True
			For Each c As ClientLicense In licenseManager.Clients
				If(c.Installed) Then
					noClients = False
					Exit For
				End If
			Next

			' The expiry is synced from the web data before either file is written, so both copies
			' carry the server's date.
			If(licenseManager.WebLicenseInfo.TimeOutDate.ToUniversalTime() <> licenseManager.EndTime.ToUniversalTime()) Then
				licenseManager.EndTime = licenseManager.WebLicenseInfo.TimeOutDate.ToUniversalTime()
			End If

			' With no installed clients nothing needs a redirect, so the original is deleted and
			' only the new file is written.
			If(noClients = True) Then
				Try
					File.Delete(OriginalPath)
				Catch
				End Try

				licenseManager.LicenseMovedFrom = OriginalPath
				If(Not licenseManager.SaveToFile(NewPath)) Then Return False

				Return False
			Else
				' Installed clients already registered in an existing file at NewPath are merged
				' in, so moving onto a shared file keeps its users.
				If(File.Exists(NewPath)) Then
					Dim newLicense As New ClientLicenseManager(NewPath)

					' The constructor above clears the shared error, so this tests only whether
					' NewPath loaded cleanly.
					If(ErrorInfo Is Nothing) Then
						For Each c As ClientLicense In newLicense.Clients
							If(c.Installed) Then
								licenseManager.Clients.Add(c)
							End If
						Next
					End If
				End If

				' The original becomes a redirect to NewPath for GetManager in the outer class to
				' follow, then the full license is written to NewPath with the redirect cleared
				' and its origin recorded.
				licenseManager.LicenseMovedTo = NewPath
				If(Not licenseManager.SaveToFile(OriginalPath)) Then Return False

				licenseManager.LicenseMovedTo = ""
				licenseManager.LicenseMovedFrom = OriginalPath
				If(Not licenseManager.SaveToFile(NewPath)) Then Return False

				Return True
			End If
		End Function

		''' <summary>
		''' Moves the license file to the web
		''' </summary>
		''' <param name="OriginalPath">The original path of the license file.</param>
		''' <returns>Returns true on success</returns>
		''' <remarks></remarks>
		Public Shared Function MoveLicenseFileToWeb(ByVal OriginalPath As String) As Boolean
			_ErrorInfo = Nothing
			Dim licenseManager As New ClientLicenseManager(OriginalPath)

			Dim noClients As Boolean = True
			For Each c As ClientLicense In licenseManager.Clients
				If(c.Installed) Then
					noClients = False
					Exit For
				End If
			Next

			' Any installed client means other machines rely on the file, so it is uploaded and
			' kept as a redirect rather than deleted.
			If(noClients = True) Then 'No clients installed on this machine have a license, so just delete the file so we won't bug anyone else about it
				Try
					File.Delete(OriginalPath)
				Catch
				End Try

				Return False
			End If

			If(System.Diagnostics.Debugger.IsAttached) Then
				System.Diagnostics.Debugger.Break()
			End If

			' Read and parse failures are swallowed; an empty or unreadable file simply finds no
			' Clients node and uploads nothing.
			Dim xmlString As String = ""
			Try
				xmlString = Classes.[Shared].DecryptData(System.IO.File.ReadAllBytes(OriginalPath))
			Catch
			End Try

			Dim xmlDOC As New XmlDocument
			xmlDOC.XmlResolver = Nothing
			Try
				Try
					xmlDOC.LoadXml(xmlString)
				Catch
				End Try
				Dim clientsNode As XmlNode = xmlDOC.SelectSingleNode("//Clients")
				If(Not clientsNode Is Nothing) Then
					Try
						' The XML is passed through XmlConvert.EncodeName before sending, and the
						' service's reply is not checked.
						Dim result As String = [Shared].ServiceRequest(Of String).Return("SetClientLicensesFromString", XmlConvert.EncodeName(clientsNode.OuterXml))
					Catch
					End Try
				End If
			Finally
				xmlDOC = Nothing
				GC.Collect()
			End Try

			' The redirect is written even if the upload failed, so the next GetManager switches
			' this license to the web.
			licenseManager.LicenseMovedTo = "[WebService]"
			If(Not licenseManager.SaveToFile(OriginalPath)) Then Return False

			Return True
		End Function

#End Region

	End Class

	''' <summary>
	''' One machine's registration within a license: installed state, machine, user, serial, key and
	''' the path of the shared license file.
	''' </summary>
	Public Class ClientLicense

#Region " Variables "

		Private _Filename As String = ""

		Private _Installed As Boolean = False
		Private _InstalledDate As DateTime = #12:00:00 AM#
		Private _MachineName As String = ""
		Private _UserName As String = ""
		Private _SerialNumber As String = ""
		Private _ID As Integer = -1
		Private _LicenseFilePath As String = ""
		Private _LicenseKey As String = ""

		''' <summary>
		''' Shared override that makes Installed report True for every instance regardless of the
		''' stored value.
		''' </summary>
		Private Shared _IgnoreInstalled As Boolean = False

		Private Shared _ErrorInfo As Exception = Nothing

		''' <summary>
		''' Written to XML only when True; LoadFromXML never reads it back, so it stays False for
		''' loaded instances.
		''' </summary>
		Private _FirstLoad As Boolean = False

#End Region

		Public Sub New()
		End Sub

		''' <summary>
		''' Reads the encrypted local file, whose root is either a ClientLicense element or a
		''' LicenseInfo element wrapping one.
		''' </summary>
		Public Sub New(ByVal Filename As String)
			Me.Filename = Filename

			' Stays empty if the file cannot be read or decrypted, which makes LoadXml fail and
			' the error is recorded below.
			Dim XMLString As String = ""
			Try
				XMLString = Classes.[Shared].DecryptData(System.IO.File.ReadAllBytes(Filename))
			Catch
			End Try

			Dim XMLDoc As New XmlDocument
			XMLDoc.XmlResolver = Nothing
			Try
				XMLDoc.LoadXml(XMLString)

				Dim clientLicenseNode As XmlNode = XMLDoc.DocumentElement
				If(Not clientLicenseNode Is Nothing AndAlso clientLicenseNode.Name = "LicenseInfo") Then
					clientLicenseNode = clientLicenseNode.SelectSingleNode("ClientLicense")
				End If

				LoadFromXML(clientLicenseNode)

				' A missing ClientLicense element reaches this line as Nothing and throws here,
				' which is caught and stored in ErrorInfo.
				Dim firstLoadAttr As XmlAttribute = clientLicenseNode.Attributes("FirstLoad")
				' On first load the blank attributes have just been filled from this machine;
				' re-saving writes those values and, because _FirstLoad is False, drops the
				' FirstLoad flag, so this happens once.
				If(Not firstLoadAttr Is Nothing AndAlso firstLoadAttr.Value = "True") Then
					XMLDoc.InnerXml = XMLDoc.InnerXml.Replace(clientLicenseNode.OuterXml, SaveToXML.OuterXml)
					Try
						File.WriteAllBytes(Filename, Classes.[Shared].EncryptData(XMLDoc.OuterXml))
					Catch ex As Exception
						_ErrorInfo = ex
					End Try
				End If

				Return
			Catch ex As Exception
				_ErrorInfo = ex
				Return
			Finally
				XMLDoc = Nothing
				GC.Collect()
			End Try
		End Sub

		Public Sub New(ByVal XMLNode As XmlNode)
			LoadFromXML(XMLNode)
		End Sub

		''' <summary>
		''' Maps a web service record: installed means an install date with no uninstall date, and
		''' SerialNumber takes the record's IPAddress field.
		''' </summary>
		Public Sub New(ByVal c As GHOD_ClientLicence)
			With Me
				.Installed = c.DateInstalled <> Nothing AndAlso c.DateUninstalled = Nothing
				.InstalledDate = c.DateInstalled
				.MachineName = c.ComputerName
				.SerialNumber = c.IPAddress
				.LicenseKey = c.ManagerKey
				.UserName = c.UserName
			End With
		End Sub

#Region " Public Functions & Properties "

		''' <summary>
		''' Gets or sets a value indicating whether [ignore installed].
		''' </summary>
		''' <value><c>true</c> if [ignore installed]; otherwise, <c>false</c>.</value>
		''' <remarks></remarks>
		Public Shared Property IgnoreInstalled() As Boolean
			Get
				Return _IgnoreInstalled
			End Get
			Set(ByVal value As Boolean)
				_IgnoreInstalled = value
			End Set
		End Property


		''' <summary>
		''' Gets or sets the filename.
		''' </summary>
		''' <value>The filename.</value>
		''' <remarks></remarks>
		Public Property Filename() As String
			Get
				Return _Filename
			End Get
			Set(ByVal value As String)
				_Filename = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets a value indicating whether this <see cref="Client.ClientLicense"/> is installed.
		''' 
		''' On Get, returns whether _Installed is true or IgnoreInstalled is true
		''' </summary>
		''' <value><c>true</c> if installed; otherwise, <c>false</c>.</value>
		Public Property Installed() As Boolean
			Get
				' Returns False only when neither the stored flag nor the shared IgnoreInstalled
				' override is set.
				If(_Installed = False AndAlso IgnoreInstalled = False) Then
					Return False
				End If
				Return True
			End Get
			Set(ByVal value As Boolean)
				_Installed = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the date when this client was installed.
		''' </summary>
		Public Property InstalledDate() As DateTime
			Get
				Return _InstalledDate
			End Get
			Set(ByVal value As DateTime)
				_InstalledDate = value
			End Set
		End Property
		Public Property MachineName() As String
			Get
				Return _MachineName
			End Get
			Set(ByVal value As String)
				_MachineName = value
			End Set
		End Property
		Public Property UserName() As String
			Get
				Return _UserName
			End Get
			Set(ByVal value As String)
				_UserName = value
			End Set
		End Property
		Public Property SerialNumber() As String
			Get
				Return _SerialNumber
			End Get
			Set(ByVal value As String)
				_SerialNumber = value
			End Set
		End Property
		Public Property ID() As Integer
			Get
				Return _ID
			End Get
			Set(ByVal value As Integer)
				_ID = value
			End Set
		End Property
		Public Property LicenseFilePath() As String
			Get
				Return _LicenseFilePath
			End Get
			Set(ByVal value As String)
				_LicenseFilePath = value
			End Set
		End Property
		Public Property LicenseKey() As String
			Get
				Return _LicenseKey
			End Get
			Set(ByVal value As String)
				_LicenseKey = value
			End Set
		End Property
		Public Shared ReadOnly Property ErrorInfo() As Exception
			Get
				Return _ErrorInfo
			End Get
		End Property
		Public Property FirstLoad() As Boolean
			Get
				Return _FirstLoad
			End Get
			Set(ByVal value As Boolean)
				_FirstLoad = value
			End Set
		End Property
		''' <summary>
		''' A client counts as activated only on the machine whose serial number it stores, and only
		''' while Installed is True.
		''' </summary>
		Public ReadOnly Property IsActivated() As Boolean
			Get
				If( _
					(_SerialNumber <> [Shared].GetSerialNumber()) OrElse _
					(Installed = False)) Then
					Return False
				End If

				Return True
			End Get
		End Property

		''' <summary>
		''' Absent attributes leave fields unchanged; present but empty ones are filled from this
		''' machine, for example MachineName="" becomes My.Computer.Name.
		''' </summary>
		Public Sub LoadFromXML(ByVal XMLNode As XmlNode)
			If(Not XMLNode Is Nothing) Then
				Dim installedAttr As XmlAttribute = XMLNode.Attributes("Installed")
				Dim installedDateAttr As XmlAttribute = XMLNode.Attributes("InstalledDate")
				Dim machineNameAttr As XmlAttribute = XMLNode.Attributes("MachineName")
				Dim userNameAttr As XmlAttribute = XMLNode.Attributes("UserName")
				Dim serialNumberAttr As XmlAttribute = XMLNode.Attributes("SerialNumber")
				Dim licenseFilePathAttr As XmlAttribute = XMLNode.Attributes("LicenseFilePath")
				Dim licenseKeyAttr As XmlAttribute = XMLNode.Attributes("LicenseKey")

				' Uses implicit string to Boolean conversion, so values other than Boolean text
				' throw to the caller.
				If(Not installedAttr Is Nothing AndAlso installedAttr.Value <> "") Then _Installed = installedAttr.Value

				' An unparseable date is ignored and the previous value kept.
				If(Not installedDateAttr Is Nothing AndAlso installedDateAttr.Value <> "") Then
					Try
						_InstalledDate = DateTime.Parse(installedDateAttr.Value)
					Catch
					End Try
				End If

				If(Not machineNameAttr Is Nothing AndAlso machineNameAttr.Value <> "") Then
					_MachineName = machineNameAttr.Value
				ElseIf(Not machineNameAttr Is Nothing AndAlso machineNameAttr.Value = "") Then
					_MachineName = My.Computer.Name
				End If

				If(Not userNameAttr Is Nothing AndAlso userNameAttr.Value <> "") Then
					_UserName = userNameAttr.Value
				ElseIf(Not userNameAttr Is Nothing AndAlso userNameAttr.Value = "") Then
					_UserName = Classes.[Shared].WindowsUsername
				End If

				If(Not serialNumberAttr Is Nothing AndAlso serialNumberAttr.Value <> "") Then
					_SerialNumber = serialNumberAttr.Value
				ElseIf(Not serialNumberAttr Is Nothing AndAlso serialNumberAttr.Value = "") Then
					' An empty serial binds this entry to the machine doing the load, which
					' IsActivated then matches.
					_SerialNumber = [Shared].GetSerialNumber()
				End If

				If(Not licenseFilePathAttr Is Nothing AndAlso licenseFilePathAttr.Value <> "") Then _LicenseFilePath = licenseFilePathAttr.Value
				If(Not licenseKeyAttr Is Nothing AndAlso licenseKeyAttr.Value <> "") Then _LicenseKey = licenseKeyAttr.Value
			End If
		End Sub

		''' <summary>
		''' Produces a standalone ClientLicense element with every attribute written, empty or not,
		''' which the local file and the manager's Clients list both use.
		''' </summary>
		Public Function SaveToXML() As XmlNode
			Dim XMLDoc As New XmlDocument

			XMLDoc.InnerXml = "<ClientLicense />"

			Dim installedAttr As XmlAttribute = XMLDoc.CreateAttribute("Installed")
			installedAttr.Value = _Installed.ToString
			XMLDoc.DocumentElement.Attributes.Append(installedAttr)

			Dim installedDateAttr As XmlAttribute = XMLDoc.CreateAttribute("InstalledDate")
			installedDateAttr.Value = _InstalledDate.ToString
			XMLDoc.DocumentElement.Attributes.Append(installedDateAttr)

			Dim machineNameAttr As XmlAttribute = XMLDoc.CreateAttribute("MachineName")
			machineNameAttr.Value = _MachineName.ToString
			XMLDoc.DocumentElement.Attributes.Append(machineNameAttr)

			Dim userNameAttr As XmlAttribute = XMLDoc.CreateAttribute("UserName")
			userNameAttr.Value = _UserName.ToString
			XMLDoc.DocumentElement.Attributes.Append(userNameAttr)

			Dim serialNumberAttr As XmlAttribute = XMLDoc.CreateAttribute("SerialNumber")
			serialNumberAttr.Value = _SerialNumber.ToString
			XMLDoc.DocumentElement.Attributes.Append(serialNumberAttr)

			Dim licenseFilePathAttr As XmlAttribute = XMLDoc.CreateAttribute("LicenseFilePath")
			licenseFilePathAttr.Value = _LicenseFilePath.ToString
			XMLDoc.DocumentElement.Attributes.Append(licenseFilePathAttr)

			Dim licenseKeyAttr As XmlAttribute = XMLDoc.CreateAttribute("LicenseKey")
			licenseKeyAttr.Value = _LicenseKey.ToString
			XMLDoc.DocumentElement.Attributes.Append(licenseKeyAttr)

			If(_FirstLoad = True) Then
				Dim firstLoadAttr As XmlAttribute = XMLDoc.CreateAttribute("FirstLoad")
				firstLoadAttr.Value = "True"
				XMLDoc.DocumentElement.Attributes.Append(firstLoadAttr)
			End If

			Return XMLDoc.DocumentElement
		End Function

		''' <summary>
		''' Writes only this client element, encrypted, replacing the file; returns False and stores
		''' the exception on failure.
		''' </summary>
		Public Function SaveToFile(ByVal Filename As String) As Boolean
			Try
				Dim xmlString As String = SaveToXML.OuterXml

				Dim data() As Byte = Classes.[Shared].EncryptData(xmlString)
				Dim fStream As New FileStream(Filename, FileMode.Create, FileAccess.Write)
				fStream.Write(data, 0, data.Length)
				fStream.Close()

				Return True
			Catch ex As Exception
				_ErrorInfo = ex
				Return False
			End Try
		End Function
		''' <summary>
		''' Registers this machine with the service; on a reply of "Success#" followed by an id it
		''' stores the id, activates it, marks the client installed and saves to Filename.
		''' </summary>
		Public Sub Activate()
			Try
				Dim ID As String = [Shared].ServiceRequest(Of String).Return("OnInstallClient", LicenseKey, RalsaVia.Classes.[Shared].WindowsUsername, "", My.Computer.Name, False, [Shared].GetSerialNumber())

				If(ID.StartsWith("Success#")) Then
					' Strips the prefix, so a reply of "Success#42" leaves "42".
					ID = ID.Substring("Success#".Length)

					WriteDatabaseID(ID)
					Activate(ID)

					Installed = True
					InstalledDate = Now
					' A non-numeric id makes TryParse set ID to 0.
					Int32.TryParse(ID, Me.ID)

					SaveToFile(Filename)
				End If
			Catch
			End Try
		End Sub
#End Region

#Region " Private Functions "

		''' <summary>
		''' Stores the id as a string value under the current user's registry hive; failures are
		''' ignored.
		''' </summary>
		Private Sub WriteDatabaseID(ByVal ID As String)
			Try
				Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\\RalsaVia Ltd\\Global Help On Demand", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
				key.SetValue("ID", ID)
				key.Close()
			Catch
			End Try
		End Sub
		''' <summary>
		''' Reports the id to the service; the returned status is not used and errors are ignored.
		''' </summary>
		Private Sub Activate(ByVal ID As String)
			Try
				Dim status As String = [Shared].ServiceRequest(Of String).Return("ActivateClient", ID)
			Catch
			End Try
		End Sub

#End Region
	End Class

	Public Class Forms

		Public Class frmClientLicenseInfo

			Public Sub New()
				MyBase.New()

				'This call is required by the Windows Form Designer.
				InitializeComponent()
			End Sub

			''' <summary>
			''' Draws a light bottom border, the help icon faded by a translucent white wash and
			''' offset to -30,-30 so it is clipped at the top left, and the title text beside it.
			''' </summary>
			Private Sub pnlBanner_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlBanner.Paint
				e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

				e.Graphics.DrawLine(New Pen(Color.FromArgb(200, 200, 200)), 0, pnlBanner.Height - 1, pnlBanner.Width, pnlBanner.Height - 1)

				Dim bmp As New Bitmap(My.Resources.help_icon1, 130, 130)
				Dim g As Graphics = Graphics.FromImage(bmp)
				' Alpha 40 over white lightens the icon so the title drawn over the banner stays
				' readable.
				g.FillRectangle(New SolidBrush(Color.FromArgb(40, 255, 255, 255)), New Rectangle(0, 0, bmp.Width, bmp.Height))
				g.Dispose()

				e.Graphics.DrawImage(bmp, New Rectangle(-30, -30, 130, 130), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)

				e.Graphics.DrawString("Global Help On Demand Licence", New Font(Classes.FontPicker.FontName, 16), New SolidBrush(Color.FromArgb(30, 30, 30)), 100, 25)
			End Sub

			Private Sub frmClientLicenseInfo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
				e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

				e.Graphics.DrawLine(New Pen(Color.FromArgb(230, 230, 230)), 0, wzdOK.Top - 10, Me.Width, wzdOK.Top - 10)
			End Sub

			Private Sub wzdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles wzdOK.Click
				Me.Close()
			End Sub

			Private Sub llblDetails_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llblDetails.LinkClicked
				' ErrorInfo here is the outer Client's shared error, set by the IsActivated check
				' that SetFields performs.
				If(Not ErrorInfo Is Nothing) Then
					MessageBox.Show(ErrorInfo.ToString(), "Licence Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
				End If
			End Sub

			''' <summary>
			''' Sets the values of the fields in the form, according to the status of the license
			''' </summary>
			''' <remarks></remarks>
			Public Sub SetFields()
				Dim toolTip As New ToolTip()

				If(LicenseInfo.LicenseKey <> "") Then
					lbl1Text.Text = LicenseInfo.LicenseKey
				Else
					lbl1Text.Text = "Evaluation"
				End If

				' An empty path or the "[WebService]" sentinel means the license comes from the
				' web; any other value is a file path and is shown as well as given as the
				' tooltip.
				If(LicenseInfo.LicenseFilePath = "[WebService]" OrElse LicenseInfo.LicenseFilePath = "") Then
					lbl2Text.Text = "Web Licensing"
					lbl3Text.Text = "RalsaVia Licence Server"

					toolTip.SetToolTip(lbl3Text, "Last connected: " & Client.ClientManager.LastSuccessfullWebConnection.ToUniversalTime().ToString())
				Else
					lbl2Text.Text = "Network Based Licensing"
					lbl3Text.Text = LicenseInfo.LicenseFilePath

					toolTip.SetToolTip(lbl3Text, LicenseInfo.LicenseFilePath)
				End If

				lbl4Text.Text = Client.ClientManager.EndTime.ToLongDateString
				' Evaluating IsActivated also refreshes the outer error, so the details link shown
				' on failure opens the message for this check.
				If(Client.IsActivated = True) Then
					lbltitle.Text = "Global Help on Demand is licensed"
					lbltitle.ForeColor = Color.DarkGreen

					llblDetails.Visible = False
				Else
					lbltitle.Text = "Global Help on Demand is not licensed"
					lbltitle.ForeColor = Color.DarkRed

					llblDetails.Visible = True
				End If
			End Sub

		End Class

	End Class

End Class
