' Decides when to ask the update server for the latest release number, compares it with the
' running release and, if the user agrees, opens the download pages in the browser.
' CheckForNewUpdates chooses the behaviour from the days elapsed since
' Options.DataTestAggiornamenti. TestAggiornamento performs the query and the user dialog, and
' Salva_TestAggiornamento records the check by saving the whole Options file.
' ConfigurazioniSoftware must be set first, since every step reads constants, texts and options
' from it.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Windows.Forms
Imports FunzioniComuni


Public Class SoftwareUpdate

   Private _ConfigurazioniSoftware As ConfigurazioniSoftware
   Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
      Get
         Return (_ConfigurazioniSoftware)
      End Get
      Set(ByVal value As ConfigurazioniSoftware)
         _ConfigurazioniSoftware = value
      End Set
   End Property

   Private ReadOnly FunzioniWeb As New GestioneWeb

   ''' <summary>
   ''' Set to True only when the user accepts an update, and never reset for this instance;
   ''' CheckForNewUpdates returns it.
   ''' </summary>
   Private _HasUpdates As Boolean
   ''' <summary>
   ''' ForceCheck queries immediately. Otherwise, past 180 days the user is prompted until the site
   ''' answers or they decline; from 11 to 180 days the check is silent and skipped if the site is
   ''' unreachable; at 10 days or fewer nothing happens. For example, a last check 45 days ago takes
   ''' the silent branch. Exceptions are swallowed, and the current _HasUpdates is returned either
   ''' way.
   ''' </summary>
   Public Function CheckForNewUpdates(Optional ByVal ForceCheck As Boolean = False) As Boolean
      Try
         If ForceCheck Then
            If TestAggiornamento() Then Me.Salva_TestAggiornamento()
         Else
            Dim intDay As Long = DateDiff(DateInterval.Day, Me.ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti, Now)
            If intDay > 180 Then
               If Me.FunzioniWeb.WebSiteIsAvailable Then
                  If TestAggiornamento() Then Me.Salva_TestAggiornamento()
               Else
                  ' The user is asked again after each failed connection; answering No ends the
                  ' loop. When the site becomes reachable the test runs once and the loop exits,
                  ' showing message 155 if the query itself failed.
                  Do While MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(140) & Environment.NewLine & Me.ConfigurazioniSoftware.DescrizioniInLingua(141) & Environment.NewLine & Environment.NewLine & Me.ConfigurazioniSoftware.DescrizioniInLingua(142), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes
                     If Me.FunzioniWeb.WebSiteIsAvailable Then
                        If Not TestAggiornamento() Then MessageBox.Show(Me.ConfigurazioniSoftware.DescrizioniInLingua(155), Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Do
                     End If
                     With Me.ConfigurazioniSoftware
                        MessageBox.Show(.DescrizioniInLingua(.Constants.Messages.Connessione), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                     End With
                  Loop
                  ' Runs even when the user declined, so a refused check still resets the 180-day
                  ' countdown.
                  Me.Salva_TestAggiornamento()
               End If
            ElseIf intDay > 10 Then
               If Me.FunzioniWeb.WebSiteIsAvailable Then
                  If TestAggiornamento() Then Me.Salva_TestAggiornamento()
               End If
            End If
         End If
      Catch ex As Exception
      End Try
      Return Me._HasUpdates
   End Function

   ''' <summary>
   ''' Busy-polls until the request reports ready. Returns False only when the request holds an
   ''' exception; it returns True otherwise, whether or not the release differs or the user accepts.
   ''' </summary>
   Private Function TestAggiornamento() As Boolean
      Dim wObj As New WEBhtml("http://updates.example/getrelease.php?software=" & Me.ConfigurazioniSoftware.Constants.Application.NomeSoftware)
      Do
      Loop While wObj.IsReady = False
      Dim vNuovaRel As String
      If IsNothing(wObj.Exception) Then
         vNuovaRel = wObj.GetHtml.Trim
      Else
         Return False
      End If
      With Me.ConfigurazioniSoftware
         ' Any textual difference counts as an update, including a server release that is older
         ' than the running one.
         If Not .Constants.Application.Release = vNuovaRel Then
            If MessageBox.Show(.DescrizioniInLingua(159) & Environment.NewLine & .DescrizioniInLingua(160), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
               MessageBox.Show(.DescrizioniInLingua(156) & Environment.NewLine & .DescrizioniInLingua(157), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
               ' Italian users also get a localized page, in addition to the generic update URL
               ' opened below.
               If .CurrentOptions.LinguaUtente = "ITALIANO" Then
                  Process.Start("http://" & .Constants.Site.WebUrl & "/it/" & .Constants.Application.NomeSoftware & "-aggiornamenti.htm?&Email=" & Uri.EscapeDataString(.CurrentUser.Mail) & "&Rel=" & .Constants.Application.Release & "to" & vNuovaRel)
               End If
               Dim strBuilder As New System.Text.StringBuilder
               strBuilder.Append("http://" & .Constants.Site.WebUrl & "/update.php?")
               strBuilder.Append("p=" & .Constants.Application.NomeSoftware)
               strBuilder.Append("&Email=" & Uri.EscapeDataString(.CurrentUser.Mail))
               strBuilder.Append("&Rel=" & .Constants.Application.Release & "to" & vNuovaRel)
               Process.Start(strBuilder.ToString)
               Me._HasUpdates = True
            End If
         End If
      End With
      Return True
   End Function

   ''' <summary>
   ''' Save rewrites every setting in Options, not just this date.
   ''' </summary>
   Private Sub Salva_TestAggiornamento()
      Me.ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti = Now
      Me.ConfigurazioniSoftware.CurrentOptions.Save()
   End Sub

End Class
