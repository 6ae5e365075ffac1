' Builds XML request texts and turns XML replies into UserWebClass objects. Each request method
' calls Load to rebuild the shared dtArchivio table and adds one row to it. It then puts that
' table with any other tables in a DataSet, writes the DataSet to a randomly named file under
' PercorsoFilesWeb, reads the file back as text, deletes it and returns the text. Each reply
' method saves the text to the fixed file UserWeb_Data.xml, loads it into a DataSet, maps the
' inferred tables onto result objects and deletes the file. ConfigurazioniSoftware must be set
' before any call, since every file path is built from it.
Imports System.IO
Imports System.Xml

Public Class UserWeb

	Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
	Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
	Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
	Private dtArchivio As New DataTable

	Public Sub New()

	End Sub

	''' <summary>
	''' Adds the five "Info" columns to a new dtArchivio, so a request that failed half-way (its
	''' columns, rows and DataSet still on the old table) does not stop the next. Each request
	''' method clears them afterwards.
	''' </summary>
	Public Sub Load()

		dtArchivio = New DataTable
		With dtArchivio.Columns
			.Add("Table", GetType(String))
			.Add("Operation", GetType(String))
			.Add("RegistrationEmail", GetType(String))
			.Add("UserName", GetType(String))
			.Add("Password", GetType(String))
		End With
	End Sub

	''' <summary>
	''' Request for table "U" with the caller's Operation; the text holds
	''' &lt;NewDataSet&gt;&lt;Info&gt;&lt;Table&gt;U&lt;/Table&gt;&lt;Operation&gt;…&lt;/Operation&gt;&lt;RegistrationEmail&gt;…&lt;/RegistrationEmail&gt;&lt;/Info&gt;&lt;/NewDataSet&gt;,
	''' with the root taking the DataSet's default name.
	''' </summary>
	Public Function GetUserData(Operation As String, RegistrationMail As String, Optional UserName As String = "", Optional Password As String = "") As String
		Load()

		With dtArchivio.Rows.Add
			.Item("Table") = "U"
			.Item("Operation") = Operation
			.Item("RegistrationEmail") = RegistrationMail
			' An empty UserName or Password leaves the cell DBNull, and WriteXml writes no element
			' for a DBNull cell, so the request then carries no such field.
			If UserName.Length > 0 Then .Item("UserName") = UserName
			If Password.Length > 0 Then .Item("Password") = Password
		End With

		Dim ds As New DataSet
		Dim rnd As New Random

		ds.Tables.Add(dtArchivio)
		dtArchivio.TableName = "Info"

		' The file name comes from NextDouble rounded to 9 decimals and multiplied by 1e9, e.g.
		' 0.5 gives 500000000.xml.
		Dim NomeFile As String = (Math.Round(rnd.NextDouble, 9) * 1000000000).ToString & ".xml"
		' IgnoreSchema writes only the rows, with no inline XSD, so the returned text holds just
		' the data.
		ds.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile, XmlWriteMode.IgnoreSchema)
		Dim sr As New StreamReader(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		' Read and closed first, so the file is no longer in use when it is deleted.
		Dim Richiesta As String = sr.ReadToEnd
		sr.Close()

		FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		dtArchivio.Rows.Clear()
		dtArchivio.Columns.Clear()
		dtArchivio.Dispose()
		ds.Tables.Clear()
		ds.Dispose()

		Return Richiesta
	End Function
	''' <summary>
	''' Row 0 of Details fills the user fields, Collection rows fill either CategoriaWeb or
	''' CollectionsOnWeb, and Language or User rows fill Lingue. LoadXml throws on text that is not
	''' well-formed XML before any file is written.
	''' </summary>
	Public Function ReadUserData(strData As String, Optional NomeArchivio As String = "") As UserWebClass
		Dim UserModule As New UserWebClass

		Dim xmlDoc As XmlDocument = New XmlDocument
		xmlDoc.LoadXml(strData)
		' Because the name is fixed, each reply overwrites the previous file, and ReadCategorieWeb
		' uses the same one.
		xmlDoc.Save(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		Dim dsLoad As New DataSet
		dsLoad.ReadXml(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		' Tables("Details") returns Nothing when the reply has no Details element, and the next
		' lines then throw; row 0 must also exist.
		Dim dtCliente As DataTable = dsLoad.Tables("Details")
		With UserModule
			' These three are read with no DBNull check: DBNull.ToString gives an empty string,
			' but a column missing from the inferred table makes Item throw.
			.DataScadenza = FunzioniStringhe.StringaWeb_Data(dtCliente.Rows(0).Item("ExpirationDate").ToString)
			.UserName = dtCliente.Rows(0).Item("UserName").ToString
			.Password = dtCliente.Rows(0).Item("Password").ToString
			' A DBNull cell leaves the property at its String.Empty default.
			If dtCliente.Rows(0).Item("Description") IsNot DBNull.Value Then .Descrizione = dtCliente.Rows(0).Item("Description").ToString
			If dtCliente.Rows(0).Item("Email") IsNot DBNull.Value Then .Email = dtCliente.Rows(0).Item("Email").ToString
			If dtCliente.Rows(0).Item("WebSite") IsNot DBNull.Value Then .WebSite = dtCliente.Rows(0).Item("WebSite").ToString
		End With

		If dsLoad.Tables.Contains("Collection") Then
			Dim dt As DataTable = dsLoad.Tables("Collection")
			' With NomeArchivio, only the first row whose XmlFile equals it is used, for
			' CategoriaWeb, and no match leaves CategoriaWeb empty; without it, every row becomes
			' a CollectionWebClass.
			If NomeArchivio.Length > 0 Then
				' Single quotes are doubled so the name stays a valid filter literal: a'b.xml
				' becomes XmlFile = 'a''b.xml'.
				Dim dv As New DataView(dt, "XmlFile = '" & NomeArchivio.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
				If dv.Count > 0 Then UserModule.CategoriaWeb = dv.Item(0)("Name").ToString
				dv.Dispose()

			Else
				For Each dtRow As DataRow In dt.Rows
					Dim CollWeb As New CollectionWebClass
					CollWeb.XmlFile = dtRow("XmlFile").ToString
					CollWeb.Name = dtRow("Name").ToString
					CollWeb.UpdateData = FunzioniStringhe.StringaWeb_Data(dtRow("UpdateData").ToString)
					UserModule.CollectionsOnWeb.Add(CollWeb)
				Next
			End If
			dt.Dispose()
		End If

		Dim dtLanguages As DataTable
		Dim CampoLingua As String
		' A Language table, read from its Language_Text column, is used ahead of the Language
		' column of the User table; with neither table present, Lingue stays empty.
		If dsLoad.Tables.Contains("Language") Then
			dtLanguages = dsLoad.Tables("Language")
			CampoLingua = "Language_Text"
		Else
			dtLanguages = dsLoad.Tables("User")
			CampoLingua = "Language"
		End If
		If dtLanguages IsNot Nothing Then
			For Each dtRow As DataRow In dtLanguages.Rows
				' Each value is trimmed, and StringCollection keeps duplicates as they come.
				UserModule.Lingue.Add(dtRow(CampoLingua).ToString.Trim)
			Next
		End If
		dsLoad.Dispose()

		FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		Return UserModule
	End Function

	''' <summary>
	''' The Info row carries Operation "U" with the credentials passed as old ones. The User table
	''' carries the new record from UserWeb, and Languages holds one Code row per entry of Lingue.
	''' </summary>
	Public Function SaveUserData(RegistrationMail As String, UserNameOld As String, PasswordOld As String, UserWeb As UserWebClass) As String
		Load()
		Dim dsSave As New DataSet

		With dtArchivio.Rows.Add
			.Item("Table") = "U"
			.Item("Operation") = "U"
			.Item("RegistrationEmail") = RegistrationMail
			.Item("UserName") = UserNameOld
			.Item("Password") = PasswordOld
		End With
		dtArchivio.TableName = "Info"
		dsSave.Tables.Add(dtArchivio)

		Dim dtUser As New DataTable
		With dtUser
			.Columns.Add("UserName", GetType(String))
			.Columns.Add("Password", GetType(String))
			.Columns.Add("Description", GetType(String))
			.Columns.Add("WebSite", GetType(String))
			.Columns.Add("Email", GetType(String))
			' Dates left at their Nothing default are Date.MinValue and are written as that value;
			' unset strings are String.Empty and become empty elements rather than being left out.
			.Columns.Add("RegistrationDate", GetType(DateTime))
			.Columns.Add("ExpirationDate", GetType(DateTime))

			With .Rows.Add
				.Item("UserName") = UserWeb.UserName
				.Item("Password") = UserWeb.Password
				.Item("Description") = UserWeb.Descrizione
				.Item("WebSite") = UserWeb.WebSite
				.Item("Email") = UserWeb.Email
				.Item("RegistrationDate") = UserWeb.DataRegistrazione
				.Item("ExpirationDate") = UserWeb.DataScadenza
			End With
		End With
		dtUser.TableName = "User"
		dsSave.Tables.Add(dtUser)

		Dim dtLanguages As New DataTable
		With dtLanguages
			.Columns.Add("Code", GetType(String))

			' With no languages the table has no rows, and WriteXml writes no Languages element.
			For Each csLanguage As String In UserWeb.Lingue
				With .Rows.Add
					.Item("Code") = csLanguage
				End With
			Next
		End With
		dtLanguages.TableName = "Languages"
		dsSave.Tables.Add(dtLanguages)

		Dim rnd As New Random
		Dim NomeFile As String = (Math.Round(rnd.NextDouble, 9) * 1000000000).ToString & ".xml"

		dsSave.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile, XmlWriteMode.IgnoreSchema)

		Dim sr As New StreamReader(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		' Read and closed first, so the file is no longer in use when it is deleted.
		Dim Richiesta As String = sr.ReadToEnd
		sr.Close()

		FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		dtArchivio.Rows.Clear()
		dtArchivio.Columns.Clear()
		dtArchivio.Dispose()
		dtUser.Rows.Clear()
		dtUser.Columns.Clear()
		dtUser.Dispose()
		dtLanguages.Rows.Clear()
		dtLanguages.Columns.Clear()
		dtLanguages.Dispose()
		dsSave.Tables.Clear()
		dsSave.Dispose()

		Return Richiesta
	End Function

	''' <summary>
	''' Request for table "C" with Operation "R"; unlike GetUserData, empty credentials are stored
	''' as empty strings, not DBNull, so they still appear as empty elements.
	''' </summary>
	Public Function GetCategorieWeb(RegistrationMail As String, UserName As String, Password As String) As String
		Load()

		With dtArchivio.Rows.Add
			.Item("Table") = "C"
			.Item("Operation") = "R"
			.Item("RegistrationEmail") = RegistrationMail
			.Item("UserName") = UserName
			.Item("Password") = Password
		End With

		Dim ds As New DataSet
		Dim rnd As New Random

		ds.Tables.Add(dtArchivio)
		dtArchivio.TableName = "Info"

		Dim NomeFile As String = (Math.Round(rnd.NextDouble, 9) * 1000000000).ToString & ".xml"
		ds.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile, XmlWriteMode.IgnoreSchema)
		Dim sr As New StreamReader(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		' Read and closed first, so the file is no longer in use when it is deleted.
		Dim Richiesta As String = sr.ReadToEnd
		sr.Close()

		FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesWeb & NomeFile)
		dtArchivio.Rows.Clear()
		dtArchivio.Columns.Clear()
		dtArchivio.Dispose()
		ds.Tables.Clear()
		ds.Dispose()

		Return Richiesta
	End Function

	''' <summary>
	''' Each row of the first inferred table gives one entry, with its first column trimmed and used
	''' as both Key and Descrizione; when the reply infers no table, the list is empty.
	''' </summary>
	Public Function ReadCategorieWeb(strData As String) As List(Of GenericListClass)
		Dim ListCategorie As New List(Of GenericListClass)

		Dim xmlDoc As XmlDocument = New XmlDocument
		xmlDoc.LoadXml(strData)
		xmlDoc.Save(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		Dim dsLoad As New DataSet
		dsLoad.ReadXml(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		If dsLoad.Tables.Count > 0 Then
			Dim dt As DataTable = dsLoad.Tables(0)
			For Each dtRow As DataRow In dt.Rows
				Dim param As New GenericListClass

				param.Key = dtRow(0).ToString.Trim
				param.Descrizione = param.Key
				ListCategorie.Add(param)
			Next
			dt.Dispose()
		End If
		dsLoad.Tables.Clear()
		dsLoad.Dispose()

		FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesWeb & "UserWeb_Data.xml")

		Return ListCategorie
	End Function
End Class

''' <summary>
''' Properties start non-Nothing: strings at String.Empty, dates at Date.MinValue and lists empty,
''' and ReadUserData overwrites only what the reply holds.
''' </summary>
Public Class UserWebClass
	Public Property UserName As String = String.Empty
	Public Property Password As String = String.Empty
	Public Property Descrizione As String = String.Empty
	Public Property Email As String = String.Empty
	Public Property WebSite As String = String.Empty
	Public Property DataRegistrazione As Date = Nothing
	Public Property DataScadenza As Date = Nothing
	Public Property CategoriaWeb As String = String.Empty

	Public Property Lingue As New Collections.Specialized.StringCollection
	Public Property CollectionsOnWeb As New List(Of CollectionWebClass)
End Class

''' <summary>
''' One row of the reply's Collection table, filled only when ReadUserData gets no NomeArchivio.
''' </summary>
Public Class CollectionWebClass
	Public Property XmlFile As String = String.Empty
	Public Property Name As String = String.Empty
	Public Property UpdateData As Date = Nothing
End Class
