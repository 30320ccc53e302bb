' Searches for titles, lets the user check several results, and compares their profiles side by
' side in a grid. A search copies the title, locality and within flag from the UI, then
' m_BgwSearch sends a titles command through g_Jolie and parses the reply into m_TitleList, which
' objList shows when the worker completes. A compare first clears the grid, then m_CompareTimer
' calls Compare, which has m_BgwCompare download one XML profile per checked ID into m_DocList. On
' completion LoadGrid gives each document a column and one ucData cell per eGridRow.
' EnableInput(False) locks the controls while either worker runs, and its completion handler
' unlocks them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for MainWindow.xaml.
''' </summary>
Partial Public Class MainWindow

	'===================================================================================================================
	' Constants, structures and enumerations
	'===================================================================================================================

	Private Structure CompareData

		''' <summary>
		''' Pairs a profile ID with the zero-based grid column that shows it.
		''' </summary>
		Public ID As String
		Public ColIndex As Integer

		''' <summary>
		''' Copies both arguments straight into the fields, with no checks.
		''' </summary>
		Friend Sub New(ByVal pID As String, pCol As Integer)
			ID = pID
			ColIndex = pCol
		End Sub

	End Structure

	''' <summary>
	''' The values are grid row indexes. Identity is 0 and the rest follow in steps of one, so Discs
	''' is row 9. Each Get* method places its cell with one of these values.
	''' </summary>
	Private Enum eGridRow

		Identity = 0
		RunTime
		CaseType
		Rating
		MediaCompanies
		Video
		Features
		Audio
		SubTitles
		Discs

	End Enum

	'===================================================================================================================
	' Class level variables
	'===================================================================================================================

	Private WithEvents m_BgwCompare As New BackgroundWorker
	''' <summary>
	''' Each WithEvents field is wired to its Handles methods. For the timers this wiring happens
	''' when MainWindow_Loaded assigns them.
	''' </summary>
	Private WithEvents m_BgwSearch As New BackgroundWorker
	''' <summary>
	''' Created in MainWindow_Loaded, so the click handlers that start these timers rely on Loaded
	''' having run first.
	''' </summary>
	Private WithEvents m_ClearTimer As DispatcherTimer
	Private WithEvents m_CompareTimer As DispatcherTimer

	''' <summary>
	''' Filled by m_BgwCompare_DoWork in order of successful downloads, then read by LoadGrid. A
	''' document's position in the list is its grid column.
	''' </summary>
	Private m_DocList As New List(Of Xml.XmlDocument)
	''' <summary>
	''' Looked for in the application folder. The Help menu is shown only if this file exists.
	''' </summary>
	Private m_HelpFile As String = My.Application.Info.DirectoryPath & "\DpComparison.chm"

	''' <summary>
	''' Taken from cboLocality when a search starts. The search worker maps "Any" to "All" before
	''' building its command.
	''' </summary>
	Private m_Locality As String
	''' <summary>
	''' Shared state: GetIdentity rebuilds this list for each document, and GetRuntime reads it
	''' afterwards. So GetIdentity must run first for the same document.
	''' </summary>
	Private m_MediaTypeList As New List(Of String)
	Private m_Within As Boolean
	''' <summary>
	''' Checked-item count from objList. The compare progress text uses it as the total.
	''' </summary>
	Private m_NumSelected As Integer
	''' <summary>
	''' Replaced by the parser's result after a successful search and passed to objList.Load when
	''' the search completes.
	''' </summary>
	Private m_TitleList As New SortedList(Of String, TitleEntry)
	Private StartTime As Date

	'===================================================================================================================
	' Primary methods
	'===================================================================================================================

	Public Sub New()

		InitializeComponent()

	End Sub

	''' <summary>
	''' Side is "A" or "B" and picks element names such as DescriptionSideA. An empty description
	''' returns an empty string, so GetDiscs skips that side. Example: description "Feature", disc
	''' ID "X" and dual layer "true" give "A: Feature X (DL)".
	''' </summary>
	Private Function FormatDiscInfo(DiscNode As Xml.XmlNode, Side As String) As String

		Dim Result As String = String.Empty
		Dim Description As String
		Dim DiscID As String
		Dim DualLayered As Boolean
		Dim Layering As String

		Try
			Description = DiscNode.SelectSingleNode(String.Format("DescriptionSide{0}", Side)).InnerText
			DiscID = DiscNode.SelectSingleNode(String.Format("DiscIDSide{0}", Side)).InnerText
			' The element text is converted to Boolean here, so "true" becomes True.
			DualLayered = DiscNode.SelectSingleNode(String.Format("DualLayeredSide{0}", Side)).InnerText
			Layering = "SL"
			If DualLayered Then Layering = "DL"
			If Description <> String.Empty Then Result = String.Format("{0}: {1} {2} ({3})", Side, Description, DiscID, Layering)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

		Return Result

	End Function

	''' <summary>
	''' Collects the formatted A and B sides of every disc, one per line, into the Discs row. A
	''' profile with no readable sides gives an empty cell.
	''' </summary>
	Private Sub GetDiscs(ByVal doc As Xml.XmlDocument, colindex As Integer, ID As String)

		Dim DiscList As New List(Of String)
		Dim DiscResult As String
		Dim Info As String
		Dim DiscNodeList As Xml.XmlNodeList
		Dim ucData As ucData

		Try
			DiscNodeList = doc.SelectNodes("DVD/Discs/Disc")
			For Each DiscNode As Xml.XmlNode In DiscNodeList
				Info = FormatDiscInfo(DiscNode, "A")
				If Info <> String.Empty Then DiscList.Add(Info)
				Info = FormatDiscInfo(DiscNode, "B")
				If Info <> String.Empty Then DiscList.Add(Info)
			Next

			DiscResult = String.Join(vbCrLf, DiscList.ToArray)
			ucData = New ucData("Discs", DiscResult, ID)
			AddGridChild(ucData, colindex, eGridRow.Discs)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Runs off the UI thread. It reads m_Locality and m_Within, which btnSearch_Click set before
	''' starting the worker, and e.Argument, which holds the raw title text.
	''' </summary>
	Private Sub m_bgwSearch_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwSearch.DoWork

		Dim EditedTitle As String

		Try
			If m_Locality = "Any" Then m_Locality = "All"
			' Cleared first, so a failed request leaves the list empty and the completion handler
			' reports no matches.
			m_TitleList.Clear()

			'Search for titles matching the entered text
			EditedTitle = CStr(e.Argument)
			' The title is inserted into the quoted search parameter exactly as typed. m_Within is
			' written as its Boolean text.
			Dim cmd As String = $"?cmd=""titles""&search=""{EditedTitle}""&ol=""true""&loc=""{m_Locality}""&original=""true""&within=""{m_Within}""&nomedia=""true"""
			Dim tmpResult As TCPResult = g_Jolie.GetResult(cmd)
			' The reply is parsed only if the status is "200" and some data came back. Any other
			' outcome shows the reply's description in a message box.
			If tmpResult.HTTPResult = "200" AndAlso tmpResult.RawData <> String.Empty Then
				m_TitleList = clsParser.Parse(tmpResult.RawData)
			Else
				MessageBox.Show("I'm sorry! Something went wrong while" & vbCrLf &
					"HTTPJolie was trying to find matching titles:" & vbCrLf & vbCrLf &
					tmpResult.Description, "DpOnlineBrowser",
					MessageBoxButton.OK, MessageBoxImage.Error)
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Back on the UI thread. objList.Load receives the year filter text and returns how many
	''' entries it shows, and that count is what gets reported.
	''' </summary>
	Private Sub m_bgwSearch_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwSearch.RunWorkerCompleted

		Dim MatchCount As Integer = 0

		Try
			If m_TitleList.Count > 0 Then MatchCount = objList.Load(m_TitleList, txtYear.Text)
			If MatchCount > 0 Then
				txtNumHits.Text = $"{MatchCount} matches."
			Else
				txtNumHits.Text = "No matches found!"
			End If
			EnableInput(True)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Each ucData added here becomes a grid child tagged with its profile ID. Its Remove event is
	''' routed to Remove, so removing any cell clears that profile's whole column.
	''' </summary>
	Private Sub AddGridChild(Data As ucData, column As Integer, row As Integer)

		Try
			grdCompare.Children.Add(Data)
			Grid.SetColumn(Data, column)
			Grid.SetRow(Data, row)
			AddHandler Data.Remove, AddressOf Remove

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Clears the grid and locks the controls. The actual work runs in Compare on the first
	''' m_CompareTimer tick, about 200 ms later on the UI thread, after this handler has returned.
	''' </summary>
	Private Sub btnCompare_Click(sender As Object, e As RoutedEventArgs) Handles btnCompare.Click

		Try
			grdCompare.Children.Clear()
			grdCompare.ColumnDefinitions.Clear()
			EnableInput(False)
			m_CompareTimer.Start()

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Does nothing for a blank title. Otherwise it schedules a grid clear through m_ClearTimer,
	''' empties objList, captures the locality and within settings on the UI thread and starts the
	''' search worker.
	''' </summary>
	Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click

		Try
			If txtTitle.Text.Trim.Length > 0 Then
				m_ClearTimer.Start()
				objList.Clear()
				EnableInput(False)
				txtNumHits.Text = String.Empty
				m_Locality = cboLocality.SelectedValue
				m_Within = chkWithin.IsChecked
				m_BgwSearch.RunWorkerAsync(txtTitle.Text)
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Any change to the search inputs re-enables Search, as long as the title is not blank.
	''' </summary>
	Private Sub cboLocality_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLocality.SelectionChanged

		BtnSearchEnabler(True)

	End Sub

	Private Sub chkWithin_Click(sender As Object, e As RoutedEventArgs) Handles chkWithin.Click

		BtnSearchEnabler(True)

	End Sub

	''' <summary>
	''' Empties m_DocList before the worker starts appending to it, so the new grid holds only the
	''' current selection.
	''' </summary>
	Private Sub Compare()

		Dim SelectedIDs As String()

		Try
			m_DocList.Clear()
			grdCompare.Children.Clear()
			grdCompare.ColumnDefinitions.Clear()
			SelectedIDs = objList.GetCheckedIDs
			txtProgress.Visibility = Visibility.Visible
			' Must be set before RunWorkerAsync. BackgroundWorker throws on ReportProgress when
			' progress reporting is off.
			m_BgwCompare.WorkerReportsProgress = True
			m_BgwCompare.RunWorkerAsync(SelectedIDs)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>Enable or disable all key options while the data are loading.</summary>
	Private Sub EnableInput(Enable As Boolean)

		Try
			' Disabling the containers also disables the controls inside them.
			wrpMain.IsEnabled = Enable
			objList.IsEnabled = Enable
			mnuMain.IsEnabled = Enable

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Each track becomes one line of content, format and channels separated by spaces. Every
	''' AudioTrack is expected to have all three child elements.
	''' </summary>
	Private Sub GetAudio(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim AudioStr As String = String.Empty
		Dim AudioList As New List(Of String)
		Dim AudioNodeList As Xml.XmlNodeList
		Dim ucData As ucData

		Try
			AudioNodeList = doc.SelectNodes("DVD/Audio/AudioTrack")
			For Each AudioNode As Xml.XmlNode In AudioNodeList
				Dim AudioContent As String = AudioNode.SelectSingleNode("AudioContent").InnerText
				Dim AudioFormat As String = AudioNode.SelectSingleNode("AudioFormat").InnerText
				Dim AudioChannels As String = AudioNode.SelectSingleNode("AudioChannels").InnerText

				AudioList.Add($"{AudioContent} {AudioFormat} {AudioChannels}")
			Next

			AudioStr = String.Join(vbCrLf, AudioList.ToArray)
			ucData = New ucData("Audio", AudioStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.Audio)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' CaseSlipCover is optional. When it is missing, Cover stays False and only the case type is
	''' shown.
	''' </summary>
	Private Sub GetCaseType(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim CaseTypeStr As String
		Dim Cover As Boolean
		Dim ucData As ucData

		Try
			CaseTypeStr = doc.SelectSingleNode("DVD/CaseType").InnerText
			Cover = False
			' The element text is converted to Boolean, so "true" appends " with Slipcover".
			If doc.SelectSingleNode("DVD/CaseSlipCover") IsNot Nothing Then Cover = doc.SelectSingleNode("DVD/CaseSlipCover").InnerText
			If Cover Then CaseTypeStr &= " with Slipcover"

			ucData = New ucData("Case type", CaseTypeStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.CaseType)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Each Feature* flag that reads exactly "true" adds its display label, one per line, in this
	''' fixed order. Any other text, including "True", leaves that feature out.
	''' </summary>
	Private Sub GetFeatures(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim FeaturesStr As String = String.Empty
		Dim FeaturesList As New List(Of String)
		Dim FeatureNode As Xml.XmlNode
		Dim ucData As ucData

		Try
			FeatureNode = doc.SelectSingleNode("DVD/Features")
			If FeatureNode.SelectSingleNode("FeatureSceneAccess").InnerText = "true" Then FeaturesList.Add("Scene Access")
			If FeatureNode.SelectSingleNode("FeaturePlayAll").InnerText = "true" Then FeaturesList.Add("Play All")
			If FeatureNode.SelectSingleNode("FeatureTrailer").InnerText = "true" Then FeaturesList.Add("Feature Trailers")
			If FeatureNode.SelectSingleNode("FeatureBonusTrailers").InnerText = "true" Then FeaturesList.Add("Bonus Trailers")
			If FeatureNode.SelectSingleNode("FeatureMakingOf").InnerText = "true" Then FeaturesList.Add("Featurettes")
			If FeatureNode.SelectSingleNode("FeatureCommentary").InnerText = "true" Then FeaturesList.Add("Commentary")
			If FeatureNode.SelectSingleNode("FeatureDeletedScenes").InnerText = "true" Then FeaturesList.Add("Deleted Scenes")
			If FeatureNode.SelectSingleNode("FeatureInterviews").InnerText = "true" Then FeaturesList.Add("Interviews")
			If FeatureNode.SelectSingleNode("FeatureOuttakes").InnerText = "true" Then FeaturesList.Add("Outtakes/Bloopers")
			If FeatureNode.SelectSingleNode("FeatureStoryboardComparisons").InnerText = "true" Then FeaturesList.Add("Storyboard Comparisons")
			If FeatureNode.SelectSingleNode("FeaturePhotoGallery").InnerText = "true" Then FeaturesList.Add("Gallery")
			If FeatureNode.SelectSingleNode("FeatureProductionNotes").InnerText = "true" Then FeaturesList.Add("Prod. Notes/Bios")
			If FeatureNode.SelectSingleNode("FeatureDVDROMContent").InnerText = "true" Then FeaturesList.Add("DVD-ROM Content")
			If FeatureNode.SelectSingleNode("FeatureGame").InnerText = "true" Then FeaturesList.Add("Interactive Games")
			If FeatureNode.SelectSingleNode("FeatureMultiAngle").InnerText = "true" Then FeaturesList.Add("Multi-angle")
			If FeatureNode.SelectSingleNode("FeatureMusicVideos").InnerText = "true" Then FeaturesList.Add("Music Videos")
			If FeatureNode.SelectSingleNode("FeatureTHXCertified").InnerText = "true" Then FeaturesList.Add("THX Certified")
			If FeatureNode.SelectSingleNode("FeatureClosedCaptioned").InnerText = "true" Then FeaturesList.Add("Closed Captioned")
			If FeatureNode.SelectSingleNode("FeatureDigitalCopy").InnerText = "true" Then FeaturesList.Add("Digital Copy")
			If FeatureNode.SelectSingleNode("FeaturePIP").InnerText = "true" Then FeaturesList.Add("Picture-in-picture")
			If FeatureNode.SelectSingleNode("FeatureBDLive").InnerText = "true" Then FeaturesList.Add("BD-Live")
			If FeatureNode.SelectSingleNode("FeatureDBOX").InnerText = "true" Then FeaturesList.Add("D-Box")
			If FeatureNode.SelectSingleNode("FeatureCineChat").InnerText = "true" Then FeaturesList.Add("CineChat")
			If FeatureNode.SelectSingleNode("FeatureMovieIQ").InnerText = "true" Then FeaturesList.Add("MovieIQ")

			FeaturesStr = String.Join(vbCrLf, FeaturesList.ToArray)
			ucData = New ucData("Features", FeaturesStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.Features)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Builds the header cell: title as caption, production year in txtExtra, and a body of
	''' optional distribution trait, locality, media types with ID, and release date.
	''' </summary>
	Private Sub GetIdentity(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim MediaTypes As String
		Dim Title As String
		Dim ProductionYear As String
		Dim DteReleased As String
		Dim DistTrait As String
		Dim ListData As String
		Dim ucData As ucData

		Try
			m_MediaTypeList.Clear()
			MediaTypes = String.Empty
			If doc.SelectSingleNode("DVD/MediaTypes/UltraHD").InnerText = "true" Then m_MediaTypeList.Add("UltraHD")
			If doc.SelectSingleNode("DVD/MediaTypes/BluRay").InnerText = "true" Then m_MediaTypeList.Add("Blu-ray")
			If doc.SelectSingleNode("DVD/MediaTypes/DVD").InnerText = "true" Then m_MediaTypeList.Add("DVD")
			If doc.SelectSingleNode("DVD/MediaTypes/HDDVD").InnerText = "true" Then m_MediaTypeList.Add("HDDVD")
			' Example: Blu-ray and DVD both "true" give "Blu-ray+DVD".
			MediaTypes = String.Join("+", m_MediaTypeList.ToArray)

			Title = doc.SelectSingleNode("DVD/Title").InnerText
			Dim Locality As String = doc.SelectSingleNode("DVD/ID_LocalityDesc").InnerText
			ProductionYear = doc.SelectSingleNode("DVD/ProductionYear").InnerText
			DistTrait = doc.SelectSingleNode("DVD/DistTrait").InnerText
			' A missing Released element shows as "?" rather than failing.
			DteReleased = CheckMissing(doc.SelectSingleNode("DVD/Released"))

			'If there is a DistTrait, use it, with Locality on the next line. Otherwise, Locality.
			If DistTrait = String.Empty Then
				ListData = $"{Locality}{vbCrLf}{MediaTypes} {ID}{vbCrLf}Released {DteReleased}"
			Else
				ListData = $"{DistTrait}{vbCrLf}{Locality}{vbCrLf}{MediaTypes} {ID}{vbCrLf}Released {DteReleased}"
			End If

			'Add entry to grid
			ucData = New ucData(Title, ListData, ID)
			ucData.txtExtra.Text = ProductionYear
			AddGridChild(ucData, ColIndex, eGridRow.Identity)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Returns "?" for a missing node, otherwise the node's text.
	''' </summary>
	Private Function CheckMissing(Node As Xml.XmlNode) As String

		Dim Result As String = "?"

		If Node IsNot Nothing Then Result = Node.InnerText

		Return Result

	End Function

	''' <summary>
	''' One line per MediaCompany element, in document order.
	''' </summary>
	Private Sub GetMediaCompanies(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim MediaCompaniesList As New List(Of String)
		Dim MediaCompaniesStr As String
		Dim MediaCompanyList As Xml.XmlNodeList
		Dim ucData As ucData

		Try
			MediaCompanyList = doc.SelectNodes("DVD/MediaCompanies/MediaCompany")
			For Each MediaCompany As Xml.XmlNode In MediaCompanyList
				MediaCompaniesList.Add(MediaCompany.InnerText)
			Next
			MediaCompaniesStr = String.Join(vbCrLf, MediaCompaniesList.ToArray)
			ucData = New ucData("Media Companies", MediaCompaniesStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.MediaCompanies)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' RatingDetails is optional. Example: rating "R" with details "violence" gives "R (violence)",
	''' and empty details give just "R".
	''' </summary>
	Private Sub GetRating(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim Rating As String
		Dim RatingDetails As String = String.Empty
		Dim Result As String
		Dim RatingDetailsNode As Xml.XmlNode
		Dim ucData As ucData

		Try
			Rating = doc.SelectSingleNode("DVD/Rating").InnerText
			RatingDetailsNode = doc.SelectSingleNode("DVD/RatingDetails")
			If RatingDetailsNode IsNot Nothing Then RatingDetails = RatingDetailsNode.InnerText
			If RatingDetails = String.Empty Then
				Result = Rating
			Else
				Result = $"{Rating} ({RatingDetails})"
			End If
			ucData = New ucData("Rating", Result, ID)
			AddGridChild(ucData, ColIndex, eGridRow.Rating)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Depends on m_MediaTypeList as left by GetIdentity for this same document.
	''' </summary>
	Private Sub GetRuntime(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim NTSCPAL As String = String.Empty
		Dim Runtime As String
		Dim Result As String
		Dim ucData As ucData

		Try
			'Runtime
			Runtime = doc.SelectSingleNode("DVD/RunningTime").InnerText

			'If DVD, then add video standard to runtime
			If m_MediaTypeList.Count = 1 AndAlso m_MediaTypeList(0) = "DVD" Then NTSCPAL = doc.SelectSingleNode("DVD/Format/FormatVideoStandard").InnerText

			' Example: runtime 120 on a DVD-only profile with standard "PAL" gives "120 minutes
			' (PAL)". If Blu-ray is also listed, it gives "120 minutes".
			If NTSCPAL = String.Empty Then
				Result = $"{Runtime} minutes"
			Else
				Result = $"{Runtime} minutes ({NTSCPAL})"
			End If

			ucData = New ucData("Runtime", Result, ID)
			AddGridChild(ucData, ColIndex, eGridRow.RunTime)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub GetSubtitles(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim SubtitlesList As New List(Of String)
		Dim SubtitlesStr As String
		Dim SubtitleNodeList As Xml.XmlNodeList
		Dim ucData As ucData

		Try
			SubtitleNodeList = doc.SelectNodes("DVD/Subtitles/Subtitle")
			For Each Subtitle As Xml.XmlNode In SubtitleNodeList
				SubtitlesList.Add(Subtitle.InnerText)
			Next

			'Put subtitle text together
			SubtitlesStr = String.Join(vbCrLf, SubtitlesList.ToArray)
			ucData = New ucData("Subtitles", SubtitlesStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.SubTitles)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Joins aspect ratio with screen format, then dimensions, then colors, then HDR types if there
	''' are any, separated by ", ".
	''' </summary>
	Private Sub GetVideo(ByVal doc As Xml.XmlDocument, ColIndex As Integer, ID As String)

		Dim VideoList As New List(Of String)
		Dim VideoStr As String
		Dim AspectRatio As String
		Dim ScreenFormat As String = String.Empty
		Dim Dimensions As String = String.Empty
		Dim Color As String = String.Empty
		Dim ColorList As New List(Of String)
		Dim HDRval As String = String.Empty
		Dim DynamicRangeList As New List(Of String)
		Dim DynamicRangeNode As Xml.XmlNode
		Dim ucData As ucData

		Try
			'Aspect ratio, e.g. "1.85:1"
			AspectRatio = doc.SelectSingleNode("DVD/Format/FormatAspectRatio").InnerText
			' Example: "1.85" becomes "1.85:1", and an empty ratio becomes "?:1".
			If AspectRatio = String.Empty Then
				AspectRatio = "?:1"
			Else
				AspectRatio &= ":1"
			End If

			'Screen Format, letterbox, anamorphic widescreen, etc.
			If doc.SelectSingleNode("DVD/Format/FormatLetterBox").InnerText = "true" Then
				' Letterbox comes first, and 16x9 upgrades it to anamorphic. Full frame and pan
				' and scan are checked only when letterbox is not "true".
				ScreenFormat = "Widescreen"
				If doc.SelectSingleNode("DVD/Format/Format16X9").InnerText = "true" Then ScreenFormat = "Anamorphic Widescreen"
			ElseIf doc.SelectSingleNode("DVD/Format/FormatFullFrame").InnerText = "true" Then
				ScreenFormat = "Full Screen"
			ElseIf doc.SelectSingleNode("DVD/Format/FormatPanAndScan").InnerText = "true" Then
				ScreenFormat = "Pan & Scan"
			End If
			VideoList.Add($"{AspectRatio} {ScreenFormat}")

			'Get dimensions
			If doc.SelectSingleNode("DVD/Format/Dimensions/Dim3DBluRay").InnerText = "true" Then
				Dimensions = $"BluRay 3D"
			ElseIf doc.SelectSingleNode("DVD/Format/Dimensions/Dim3DAnaglyph").InnerText = "true" Then
				Dimensions = $"Anaglyph 3D"
			ElseIf doc.SelectSingleNode("DVD/Format/Dimensions/Dim2D").InnerText = "true" Then
				Dimensions = "2D"
			End If
			' Added even when no dimension flag is set.
			VideoList.Add(Dimensions)

			'Get color type
			If doc.SelectSingleNode("DVD/Format/ColorFormat/ClrColor").InnerText = "true" Then ColorList.Add("Color")
			If doc.SelectSingleNode("DVD/Format/ColorFormat/ClrBlackAndWhite").InnerText = "true" Then ColorList.Add("Black & White")
			If doc.SelectSingleNode("DVD/Format/ColorFormat/ClrColorized").InnerText = "true" Then ColorList.Add("Colorized")
			If doc.SelectSingleNode("DVD/Format/ColorFormat/ClrMixed").InnerText = "true" Then ColorList.Add("Mixed")
			' Several color flags are joined with "," and no space. Example: "Color,Black &
			' White".
			Color = String.Join(",", ColorList.ToArray)
			VideoList.Add(Color)

			'Get dynamic range if any
			DynamicRangeNode = doc.SelectSingleNode("DVD/Format/DynamicRange")
			' DynamicRange is optional. Without it, or with neither flag set, no HDR entry is
			' added.
			If DynamicRangeNode IsNot Nothing Then
				If DynamicRangeNode.SelectSingleNode("DRHDR10").InnerText = "true" Then DynamicRangeList.Add("HDR10")
				If DynamicRangeNode.SelectSingleNode("DRDolbyVision").InnerText = "true" Then DynamicRangeList.Add("Dolby Vision")
				If DynamicRangeList.Count > 0 Then
					HDRval = String.Join(", ", DynamicRangeList.ToArray)
					VideoList.Add(HDRval)
				End If
			End If

			'Add the results to the grid control
			VideoStr = String.Join(", ", VideoList.ToArray)
			ucData = New ucData("Video", VideoStr, ID)
			AddGridChild(ucData, ColIndex, eGridRow.Video)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Runs on the UI thread after the compare worker finishes. Column indexes follow m_DocList
	''' order, so a profile that failed to download leaves no gap.
	''' </summary>
	Private Sub LoadGrid()

		Dim CompareColumn As ColumnDefinition
		Dim ID As String

		Try
			For LISTNDX As Integer = 0 To m_DocList.Count - 1
				CompareColumn = New ColumnDefinition
				' Auto width sizes each column to its widest cell.
				CompareColumn.Width = New GridLength(1, GridUnitType.Auto)
				grdCompare.ColumnDefinitions.Add(CompareColumn)

				Dim doc As Xml.XmlDocument = m_DocList(LISTNDX)
				' The profile ID read here tags every cell in the column, so Remove can find them
				' later.
				ID = doc.SelectSingleNode("DVD/ID").InnerText
				GetIdentity(doc, LISTNDX, ID)
				GetCaseType(doc, LISTNDX, ID)
				GetRuntime(doc, LISTNDX, ID)
				GetRating(doc, LISTNDX, ID)
				GetMediaCompanies(doc, LISTNDX, ID)
				GetVideo(doc, LISTNDX, ID)
				GetFeatures(doc, LISTNDX, ID)
				GetAudio(doc, LISTNDX, ID)
				GetSubtitles(doc, LISTNDX, ID)
				GetDiscs(doc, LISTNDX, ID)
			Next

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Fills the locality box from clsLocalities and puts a separator after the "United Kingdom"
	''' entry. Index 0 is selected, which is also where the Escape reset returns.
	''' </summary>
	Private Sub LoadLocalities()

		Try
			For Each Locality As String In clsLocalities.Localities
				cboLocality.Items.Add(Locality)
				If Locality = "United Kingdom" Then cboLocality.Items.Add(New Separator)
			Next
			cboLocality.SelectedIndex = 0

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	'---------------------------------------General subroutines-------------------------------------------------------

	''' <summary>Save settings to file.</summary>
	Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

		' Settings are saved every time the window closes.
		clsSettings.Save()

	End Sub

	''' <summary>
	''' Loads settings and localities before enabling input. It also creates both 200 ms timers,
	''' which the search and compare buttons depend on.
	''' </summary>
	Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

		Try
			clsSettings.Load()
			LoadLocalities()
			EnableInput(True)
			m_ClearTimer = New DispatcherTimer
			m_ClearTimer.Interval = New TimeSpan(0, 0, 0, 0, 200)
			m_CompareTimer = New DispatcherTimer
			m_CompareTimer.Interval = New TimeSpan(0, 0, 0, 0, 200)
			If IO.File.Exists(m_HelpFile) Then mnuHelp.Visibility = Visibility.Visible

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' The Preview event catches Escape before the focused child handles it. It resets the title,
	''' within, locality and year inputs and moves focus back to the title.
	''' </summary>
	Private Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown

		Try
			If e.Key = Key.Escape Then
				txtTitle.Text = String.Empty
				chkWithin.IsChecked = False
				cboLocality.SelectedIndex = 0
				txtYear.Text = String.Empty
				txtTitle.Focus()
			End If

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click

		Dim winAbout As New winAbout

		winAbout.ShowDialog()

	End Sub

	Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click

		Me.Close()

	End Sub

	''' <summary>
	''' Opens the help file with its associated program. Failures go to clsError.
	''' </summary>
	Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click

		Try
			Process.Start(m_HelpFile)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click

		Dim winSettings As New winSettings

		winSettings.ShowDialog()

	End Sub

	'---------------------------------------Background worker processes-----------------------------------------------------

	Private Sub m_BgwCompare_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwCompare.DoWork

		' e.Argument holds the array of checked IDs passed in by Compare.
		Dim SelectedIDs As String()
		Dim ProfileID As String
		Dim Doc As Xml.XmlDocument

		Try
			SelectedIDs = CType(e.Argument, String())
			For IDNDX = 0 To SelectedIDs.Count - 1
				ProfileID = SelectedIDs(IDNDX)

				' Reports the zero-based index rather than a percentage. The progress handler adds
				' one for display.
				m_BgwCompare.ReportProgress(IDNDX)

				Dim cmd As String = $"?cmd=""xml""&pid=""{ProfileID}""&ol=""true""&sync=""now""&pers=""true"""
				Dim tmpResult As TCPResult = g_Jolie.GetResult(cmd)

				' Only a "200" reply is parsed and kept. Other IDs are skipped silently, so
				' m_DocList can be shorter than the selection.
				If tmpResult.HTTPResult = "200" Then
					Doc = New Xml.XmlDocument
					Doc.LoadXml(tmpResult.RawData)
					m_DocList.Add(Doc)
				End If
			Next

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Example: with three profiles selected, index 0 shows "Downloading profile #1 of 3".
	''' </summary>
	Private Sub m_BgwCompare_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_BgwCompare.ProgressChanged

		txtProgress.Text = $"Downloading profile #{e.ProgressPercentage + 1} of {m_NumSelected}"

	End Sub

	''' <summary>
	''' Hides the progress text, builds the grid from m_DocList, and then re-enables input.
	''' </summary>
	Private Sub m_BgwCompare_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwCompare.RunWorkerCompleted

		Try
			txtProgress.Text = String.Empty
			txtProgress.Visibility = Visibility.Collapsed
			LoadGrid()
			EnableInput(True)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Stops itself first, so it acts only once for each Start call from btnSearch_Click.
	''' </summary>
	Private Sub m_ClearTimer_Tick(sender As Object, e As EventArgs) Handles m_ClearTimer.Tick

		Try
			m_ClearTimer.Stop()
			grdCompare.Children.Clear()
			grdCompare.ColumnDefinitions.Clear()

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Also stops itself first, so each compare click runs Compare only once.
	''' </summary>
	Private Sub m_CompareTimer_Tick(sender As Object, e As EventArgs) Handles m_CompareTimer.Tick

		Try
			m_CompareTimer.Stop()
			Compare()
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Search stays disabled while any item is checked, and Compare needs at least two checked
	''' items.
	''' </summary>
	Private Sub objList_CheckedChanged(Count As Integer) Handles objList.CheckedChanged

		Try
			txtNumSelected.Text = $"{Count} selected."
			BtnSearchEnabler(Count = 0)
			btnCompare.IsEnabled = Count > 1
			m_NumSelected = Count
		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Walks the children from last to first, so RemoveAt does not shift entries still to be
	''' checked. It assumes every child is a ucData, which holds because only AddGridChild adds
	''' children. It then unchecks the ID in objList.
	''' </summary>
	Private Sub Remove(ID As String)

		Try
			For IDNdx As Integer = grdCompare.Children.Count - 1 To 0 Step -1
				If CType(grdCompare.Children.Item(IDNdx), ucData).GetID = ID Then grdCompare.Children.RemoveAt(IDNdx)
			Next
			objList.Uncheck(ID)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	''' <summary>
	''' Scrolls the list by the raw wheel delta and marks the event handled, so the default scroll
	''' does not also run. Example: offset 300 with delta 120 moves to 180, which scrolls up.
	''' </summary>
	Private Sub svList_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles svList.PreviewMouseWheel

		Dim ScrollV As ScrollViewer

		Try
			ScrollV = CType(sender, ScrollViewer)
			ScrollV.ScrollToVerticalOffset(ScrollV.VerticalOffset - e.Delta)
			e.Handled = True

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	'---------------------------------------Title, Year, Locality, Within-----------------------------------------------------

	Private Sub txtTitle_KeyDown(sender As Object, e As KeyEventArgs) Handles txtTitle.KeyDown

		Try
			' Calls the click handler directly, so Enter follows the same blank-title check. The
			' Nothing argument is safe because that handler never reads e.
			If e.Key = Key.Enter Then btnSearch_Click(btnSearch, Nothing)

		Catch ex As Exception
			clsError.ShowError(ex)
		End Try

	End Sub

	Private Sub txtTitle_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTitle.TextChanged

		BtnSearchEnabler(True)

	End Sub

	Private Sub txtYear_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtYear.TextChanged

		BtnSearchEnabler(True)

	End Sub

	''' <summary>
	''' Search stays disabled whenever the trimmed title is empty, whatever Enable says.
	''' </summary>
	Private Sub BtnSearchEnabler(Enable As Boolean)

		btnSearch.IsEnabled = If(txtTitle.Text.Trim.Length <= 0, False, Enable)

	End Sub

End Class
