' Stand-in for the document server's SDK (namespaces jp.co.ricoh.ridoc.smartnavi and
' jp.co.ricoh.ridoc.smartnavi.model), with only the members the program calls. It keeps a
' cabinet as a plain folder tree: serverUrl is the cabinet's folder, each sub-folder is a
' folder unless it holds a file document.txt (lines number=, name=, status=), which makes it a
' document whose other files are its sections. An object's id is its path relative to the
' cabinet folder, with '/' between parts. Sign-in is not rebuilt: user, password and domain
' are not checked.
Imports System.IO

Namespace jp.co.ricoh.ridoc.smartnavi

	''' <summary>
	''' キャビネットへの接続と、IDによるフォルダ・文書の検索
	''' </summary>
	Public Class RsnSystem

		Private m_root As String

		Public Function Connect(ByVal serverUrl As String, ByVal userName As String, ByVal passWord As String) As model.RsnCabinet
			If Not Directory.Exists(serverUrl) Then
				Throw New DirectoryNotFoundException("No cabinet folder: " & serverUrl)
			End If
			m_root = Path.GetFullPath(serverUrl)
			Return New model.RsnCabinet(m_root, m_root)
		End Function

		Public Function Connect(ByVal serverUrl As String, ByVal userName As String, ByVal passWord As String, ByVal domainName As String) As model.RsnCabinet
			Return Connect(serverUrl, userName, passWord)
		End Function

		''' <summary>
		''' Nothing when the id names no folder.
		''' </summary>
		Public Function GetFolder(ByVal id As String) As model.RsnFolder
			Dim folderPath As String = Path.Combine(m_root, id)
			If Not Directory.Exists(folderPath) OrElse model.RsnContainer.IsDocument(folderPath) Then
				Return Nothing
			End If
			Return New model.RsnFolder(m_root, folderPath)
		End Function

		Public Function GetDocument(ByVal id As String) As model.RsnDocument
			Dim folderPath As String = Path.Combine(m_root, id)
			If Not model.RsnContainer.IsDocument(folderPath) Then
				Throw New ArgumentException("No document: " & id)
			End If
			Return New model.RsnDocument(m_root, folderPath)
		End Function

		Public Sub Disconnect()
			m_root = Nothing
		End Sub

	End Class

End Namespace

Namespace jp.co.ricoh.ridoc.smartnavi.model

	''' <summary>
	''' フォルダ・文書の共通部分(プロパティ)
	''' </summary>
	Public Class RsnObject

		Protected m_root As String
		Protected m_path As String
		Protected m_properties As New Dictionary(Of String, Object)

		Friend Sub New(ByVal root As String, ByVal objectPath As String)
			m_root = root
			m_path = objectPath
			m_properties("id") = objectPath.Substring(root.Length).Replace("\"c, "/"c).Trim("/"c)
			m_properties("name") = Path.GetFileName(objectPath)
		End Sub

		Public Function GetPropertyValue(ByVal name As String) As Object
			Return m_properties(name)
		End Function

	End Class

	''' <summary>
	''' 配下にフォルダと文書を持つもの(キャビネット、フォルダ)
	''' </summary>
	Public Class RsnContainer
		Inherits RsnObject

		Friend Sub New(ByVal root As String, ByVal objectPath As String)
			MyBase.New(root, objectPath)
		End Sub

		Friend Shared Function IsDocument(ByVal folderPath As String) As Boolean
			Return File.Exists(Path.Combine(folderPath, "document.txt"))
		End Function

		Public Function GetFolderList() As List(Of RsnFolder)
			Dim list As New List(Of RsnFolder)
			For Each subPath As String In Directory.GetDirectories(m_path)
				If Not IsDocument(subPath) Then list.Add(New RsnFolder(m_root, subPath))
			Next
			list.Sort(AddressOf CompareName)
			Return list
		End Function

		Public Function GetDocumentList() As List(Of RsnDocument)
			Dim list As New List(Of RsnDocument)
			For Each subPath As String In Directory.GetDirectories(m_path)
				If IsDocument(subPath) Then list.Add(New RsnDocument(m_root, subPath))
			Next
			list.Sort(AddressOf CompareName)
			Return list
		End Function

		Private Shared Function CompareName(ByVal x As RsnObject, ByVal y As RsnObject) As Integer
			Return String.CompareOrdinal(CStr(x.GetPropertyValue("name")), CStr(y.GetPropertyValue("name")))
		End Function

	End Class

	Public Class RsnCabinet
		Inherits RsnContainer

		Friend Sub New(ByVal root As String, ByVal objectPath As String)
			MyBase.New(root, objectPath)
		End Sub

	End Class

	Public Class RsnFolder
		Inherits RsnContainer

		Friend Sub New(ByVal root As String, ByVal objectPath As String)
			MyBase.New(root, objectPath)
		End Sub

	End Class

	''' <summary>
	''' 文書: document.txtのプロパティと、その他のファイル(セクション)
	''' </summary>
	Public Class RsnDocument
		Inherits RsnObject

		Public Const OPTION_PDF As Integer = 1

		Friend Sub New(ByVal root As String, ByVal objectPath As String)
			MyBase.New(root, objectPath)
			m_properties("number") = ""
			m_properties("status") = 0L
			For Each line As String In File.ReadAllLines(Path.Combine(objectPath, "document.txt"))
				Dim pos As Integer = line.IndexOf("="c)
				If pos > 0 Then
					Dim key As String = line.Substring(0, pos).Trim
					Dim value As String = line.Substring(pos + 1).Trim
					If key = "status" Then
						m_properties(key) = CLng(value)
					Else
						m_properties(key) = value
					End If
				End If
			Next
		End Sub

		''' <summary>
		''' document.txt以外のファイルをファイル名順に、セクション番号1から
		''' </summary>
		Public Function GetSectionList() As List(Of RsnSection)
			Dim files As New List(Of String)
			For Each filePath As String In Directory.GetFiles(m_path)
				If Path.GetFileName(filePath) <> "document.txt" Then files.Add(filePath)
			Next
			files.Sort(AddressOf String.CompareOrdinal)
			Dim list As New List(Of RsnSection)
			For Each filePath As String In files
				Dim section As New RsnSection
				section.filePath = filePath
				section.name = Path.GetFileNameWithoutExtension(filePath)
				section.sectionNo = list.Count + 1
				section.existPDF = filePath.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)
				list.Add(section)
			Next
			Return list
		End Function

		Public Sub ReadSectionData(ByVal sectionNo As Integer, ByVal readOption As Integer, ByVal stream As Stream)
			Dim section As RsnSection = GetSectionList()(sectionNo - 1)
			If readOption <> OPTION_PDF OrElse Not section.existPDF Then
				Throw New ArgumentException("Section " & sectionNo & " has no PDF")
			End If
			Using source As New FileStream(section.filePath, FileMode.Open, FileAccess.Read)
				source.CopyTo(stream)
			End Using
		End Sub

	End Class

	Public Class RsnSection
		Public name As String
		Public sectionNo As Integer
		Public existPDF As Boolean
		Friend filePath As String
	End Class

	Public Class RsnDocumentProperty
		Public Const DOCUMENT_STATUS_COMPLETE As Long = 1
	End Class

End Namespace
