Imports System.Runtime.InteropServices
Imports System.Windows

Partial Public Class Application

	''' <summary>
	''' Set by the constructor so shared code can reach the running application object.
	''' </summary>
	Public Shared Instance As Application = Nothing
	Public Shared m_otherInstancesExist = False
	Private m_strAppData As String
	''' <summary>
	''' Handle to the named single-instance semaphore opened or created in Application_Startup and
	''' closed in Application_Exit.
	''' </summary>
	Private m_semaphore As IntPtr = 0
	Private m_appTools As New AppTools
	Private m_needExit = False
	Private m_useEOWP = True
	''' <summary>
	''' Set True only as the last step of InitApp, so Application_Exit skips saving settings and
	''' stopping the web engine in a second instance or after InitApp threw partway.
	''' </summary>
	Public m_initializedNormally As Boolean = False ' means that we are not in the mode when other instances already exists

	Private Shared m_appInfo As New AppInfo
	''' <summary>
	''' Set from the "invisible" startup argument; it makes UpdateBranoRioVersionIfNeed update
	''' without prompting and RunUpdater pass "silent".
	''' </summary>
	Private Shared m_invisibleMode As Boolean = False

	Public Shared m_showOnlineTranslator As Boolean = False

	Public Sub New()
		Instance = Me
	End Sub


	Shared ReadOnly Property AppInfo() As AppInfo
		Get
			Return m_appInfo
		End Get
	End Property


	Shared ReadOnly Property IsInvisibleMode() As Boolean
		Get
			Return Application.m_invisibleMode
		End Get
	End Property

	''' <summary>
	''' Single-instance check: opening the named semaphore fails (zero handle) only when no other
	''' process has created it, so this process creates it with an initial and maximum count of 1
	''' and becomes the first instance. A later process finds the semaphore, sets
	''' m_otherInstancesExist and never runs InitApp.
	''' </summary>
	Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
		Dim strSemaphoreUnique As String
		strSemaphoreUnique = "BranoRioSemaphore"

		m_semaphore = Win32.OpenSemaphore(Win32.SEMAPHORE_ALL_ACCESS, False, strSemaphoreUnique)
		If m_semaphore = IntPtr.Zero Then
			m_semaphore = Win32.CreateSemaphore(IntPtr.Zero, 1, 1, strSemaphoreUnique)
			m_otherInstancesExist = False
		Else
			m_otherInstancesExist = True
		End If

		If m_otherInstancesExist = False Then
			For Each arg As String In e.Args
				' The comparison lowercases the argument first, so "Invisible" and "INVISIBLE"
				' also switch on invisible mode.
				If arg.ToLower() = "invisible" Then
					m_invisibleMode = True
				End If
			Next
			InitApp()
		End If
	End Sub

	''' <summary>
	''' The semaphore handle is closed before anything else, including in a second instance that
	''' only opened it.
	''' </summary>
	Private Sub Application_Exit(ByVal sender As Object, ByVal e As ExitEventArgs) Handles Me.Exit
		Win32.CloseHandle(m_semaphore)
		If m_initializedNormally Then
			GlobalVariables.SaveSettingsToDatabase()
			EO.WebEngine.Engine.Default.Stop(False)
		End If

		Dim ii As Integer
		Dim childName As String
		Dim strPath As String = ".\"
		Const childPrefix As String = "branorio_child_"

		' ii starts at 0 and is incremented before use, so the loop tries branorio_child_1.exe
		' through branorio_child_32.exe in the current directory. Delete errors are swallowed so
		' one locked file does not stop the rest or the exit.
		Do
			ii += 1
			childName = childPrefix & ii & ".exe"
			If System.IO.File.Exists(strPath & childName) Then
				Try
					System.IO.File.Delete(strPath & childName)
				Catch ex As Exception

				End Try

			End If
		Loop Until ii >= 32

	End Sub

	''' <summary>
	''' Reads g_s_Folder_Databases and g_s_DBPassword, so it must run after SetDirectoryVariables
	''' and after the password is assigned in InitApp. The hosts database string is built with no
	''' password value.
	''' </summary>
	Private Sub BuildConnectionStrings()
		GlobalVariables.g_con_string = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GlobalVariables.g_s_Folder_Databases & "\GALNENEX.mdb;Jet OLEDB:Database Password=" & GlobalVariables.g_s_DBPassword & ";"
		GlobalVariables.g_con_string_hosts = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GlobalVariables.g_s_Folder_Databases & "\hosts.mdb;Jet OLEDB:Database Password=" & ";"
		GlobalVariables.g_con_quotes_string = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & GlobalVariables.g_s_Folder_Databases & "\Quotes.mdb;Jet OLEDB:Database Password=" & GlobalVariables.g_s_DBPassword & ";"
	End Sub

	''' <summary>
	''' The parent folders are created first, then the app-named folder, then the folders held in
	''' three of the globals, so it must run after SetDirectoryVariables.
	''' </summary>
	Private Sub CreateProgramDirectories(ByVal strAppData As String)
		m_appTools.CreateDirectoryIfNotExists(strAppData & "\GALNENEX")
		m_appTools.CreateDirectoryIfNotExists(strAppData & "\GALNENEX\" & m_appInfo.Name)
		m_appTools.CreateDirectoryIfNotExists(GlobalVariables.g_s_Folder_Databases)
		m_appTools.CreateDirectoryIfNotExists(GlobalVariables.g_s_Folder_My_Screenshots)
		m_appTools.CreateDirectoryIfNotExists(GlobalVariables.g_s_Folder_Saved_pages)
	End Sub

	Private Sub InitApp()
		Dim ex As Exception = Nothing

		' m_useEOWP is initialized True, so this runs on every normal start, before any other web
		' engine setting is touched.
		If m_useEOWP Then
			EO.Base.Runtime.EnableEOWP = True
		End If

		m_appTools.AddLicenses()

		m_strAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

		m_appInfo.m_commonWindows = New CommonWindows
		' The name must be set before SetDirectoryVariables, because every app-data path embeds
		' it.
		m_appInfo.Name = "BranoRio"

		m_appInfo.m_exePath = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
		m_appInfo.m_exePath = (New Uri(m_appInfo.m_exePath)).LocalPath
		m_appInfo.ExeDir = System.IO.Path.GetDirectoryName(m_appInfo.m_exePath)

		SetDirectoryVariables(m_strAppData)
		CreateProgramDirectories(m_strAppData)

		EO.WebEngine.Engine.Default.Options.AllowProprietaryMediaFormats()

		GlobalVariables.g_s_DBPassword = ""
		BuildConnectionStrings()
		' Databases are created from the .sql scripts next to the executable before settings are
		' read from them.
		Database.CreateDatabaseIfNotExists(GlobalVariables.g_con_string, GlobalVariables.g_s_Folder_Databases & "\GALNENEX.mdb", m_appInfo.ExeDir & "\GALNENEX.sql")
		Database.CreateDatabaseIfNotExists(GlobalVariables.g_con_string_hosts, GlobalVariables.g_s_Folder_Databases & "\hosts.mdb", m_appInfo.ExeDir & "\hosts.sql")
		GlobalVariables.ReadSettingsFromDatabase(False)

		GlobalVariables.g_boSuppressAds = GlobalVariables.g_bo_Enable_Ads_Suppressor_From_Beginning

		Dim version As String
		version = GetUrlSource("http://updates.example/files/Version_For_User_Agent.txt", ex)
		' The fetched version text is substituted for {0} in the user agent template.
		GlobalVariables.g_userAgent = String.Format(GlobalVariables.g_userAgentTemplate, version)

		m_appTools.CheckNewHostsDatabaseAvailability("http://updates.example/files/hosts.mdb.txt", "http://updates.example/files/hosts_version.txt")
		m_appTools.CheckNewVersionAvailability("http://updates.example/files/BranoRio_Version.txt")

		m_initializedNormally = True
	End Sub

	''' <summary>
	''' Arguments are "silent" in invisible mode and empty otherwise.
	''' </summary>
	Private Sub RunUpdater()
		Dim args As String = ""
		If m_invisibleMode Then
			args = "silent"
		End If
		Process.Start("UpdaterBranoRio.exe", args)
	End Sub

	''' <summary>
	''' Paths take the form &lt;LocalAppData&gt;\GALNENEX\&lt;Name&gt;\&lt;sub&gt;; with Name
	''' "BranoRio" the cache path ends in \GALNENEX\BranoRio\CP. The databases folder is "." and so
	''' resolves against the current directory, unlike the quotes database folder.
	''' </summary>
	Private Sub SetDirectoryVariables(ByVal strAppData As String)
		GlobalVariables.g_s_Folder_CachePath = strAppData + "\GALNENEX\" + m_appInfo.Name + "\CP"
		GlobalVariables.g_s_Folder_Comments = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Comments"
		GlobalVariables.g_s_Folder_Databases = "."
		GlobalVariables.g_s_Folder_ExportAndImport = strAppData + "\GALNENEX\" + m_appInfo.Name + "\ExportAndImport"
		GlobalVariables.g_s_Folder_Icons = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Icons"
		GlobalVariables.g_s_Folder_License = strAppData + "\GALNENEX\" + m_appInfo.Name
		GlobalVariables.g_s_Folder_My_Screenshots = strAppData + "\GALNENEX\" + m_appInfo.Name + "\My Screenshots"
		GlobalVariables.g_s_Folder_Presets = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Presets"
		GlobalVariables.g_s_Folder_Quotes_Database = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Databases"
		GlobalVariables.g_s_Folder_Saved_pages = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Saved pages"
		' Quotes share the saved pages folder rather than getting their own.
		GlobalVariables.g_s_Folder_Quotes = GlobalVariables.g_s_Folder_Saved_pages
		GlobalVariables.g_s_Folder_Visual_History = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Visual History"
		GlobalVariables.g_s_Folder_Plugins = strAppData + "\GALNENEX\" + m_appInfo.Name + "\Plugins"
	End Sub

	Private Sub ShowOptionsWindow()
		OptionsWindow.m_instance.BringToFront()
	End Sub

	''' <summary>
	''' Every path through this method ends in MarkAsUpdated: no update needed, updater missing and
	''' not downloadable, user declined, or updater started. A missing updater executable is
	''' downloaded first, and the update only proceeds if the file then exists.
	''' </summary>
	Sub UpdateBranoRioVersionIfNeed()
		If Not m_appTools.NeedToRunUpdater Then
			m_appTools.MarkAsUpdated()
			Return
		End If

		Dim fileName As String = "UpdaterBranoRio.exe"
		Dim bExists As Boolean = System.IO.File.Exists(fileName)
		If Not bExists Then
			bExists = DownloadFile("https://updates.example/files/UpdaterBranoRio.exe.txt", fileName)
		End If
		If Not bExists Then
			m_appTools.MarkAsUpdated()
			Return
		End If

		Dim bEnableUpdate As Boolean = False

		' In invisible mode no prompt is shown and the update always runs.
		If m_invisibleMode Then
			bEnableUpdate = True
		Else
			Dim updatePrompt As New CustomMessageBox
			updatePrompt.m_message = String.Format("A new version of {0} is avalable for downloading. Would you like to update it?", AppInfo.Name)
			updatePrompt.m_title = AppInfo.Name
			updatePrompt.m_buttons = MessageBoxButton.YesNo
			updatePrompt.m_imageSource = ImageTools.ConvertDrawingImageToWPFImage(System.Drawing.SystemIcons.Question.ToBitmap)
			Dim answer As MsgBoxResult = updatePrompt.ShowMessage()
			If answer = MsgBoxResult.Yes Then
				bEnableUpdate = True
			End If
		End If

		If bEnableUpdate Then
			RunUpdater()
		End If

		m_appTools.MarkAsUpdated()
	End Sub

	Sub SkipUpdating()
		m_appTools.MarkAsUpdated()
	End Sub

	''' <summary>
	''' The run-on-logon flag is kept in the boReservedField2 column of Options.
	''' </summary>
	Function IsApplicationExecutedOnLogon() As Boolean
		Return ReadBooleanOptionFromDatabase("boReservedField2")
	End Function

	Sub WriteStartupValueToDatabase(ByVal value As Boolean)
		WriteBooleanOptionToDatabase(value, "boReservedField2")
	End Sub

	''' <summary>
	''' Returns the first column of the first row of Options, or False when the table has no rows or
	''' the value is DBNull. optionName is joined into the SQL text, so it must be a column name.
	''' </summary>
	Shared Function ReadBooleanOptionFromDatabase(ByVal optionName As String) As Boolean
		Dim returnVal As Boolean = False
		Dim db As New clsDB
		Dim dtOptions As DataTable = db.SelectByQuery("SELECT " & optionName & " FROM Options;")
		If dtOptions.Rows.Count > 0 Then
			If Not dtOptions.Rows(0).IsNull(0) Then
				returnVal = CBool(dtOptions.Rows(0)(0))
			End If
		End If
		Return returnVal
	End Function

	''' <summary>
	''' value.ToString() yields "True" or "False" in the statement text, and the UPDATE has no
	''' WHERE, so it sets that column in every Options row.
	''' </summary>
	Shared Sub WriteBooleanOptionToDatabase(ByVal value As Boolean, ByVal optionName As String)
		Dim db As New clsDB
		db.Update("UPDATE OPTIONS SET " & optionName & " = " & value.ToString() & ";")
	End Sub

	''' <summary>
	''' Only records the choice in the Options table through WriteStartupValueToDatabase.
	''' </summary>
	Sub InstallMeOnStartUp()
		WriteStartupValueToDatabase(True)
	End Sub

	Sub UninstallMeOnStartUp()
		WriteStartupValueToDatabase(False)
	End Sub

End Class
