' Form showing a memorized song's artist and title. A spacer panel is kept as tall as the input
' panel whenever that panel is enabled. The menu either closes the form or opens a web search for
' the artist and title.
Imports System.Web

Public Class MemorizedDetails
   Public Sub New()
      InitializeComponent()
      ' The handler is run once by hand so the spacer starts at the right height before any real
      ' enabled change is raised.
      InputPanelMain_EnabledChanged(Me, System.EventArgs.Empty)
   End Sub

   Private Sub InputPanelMain_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles InputPanelMain.EnabledChanged
      If InputPanelMain.Enabled Then
         PanelPushUp.Height = InputPanelMain.Bounds.Height
      Else
         PanelPushUp.Height = 0
      End If

   End Sub
   Private Sub MenuItemClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemClose.Click
      Me.Close()
   End Sub
   Private Sub MenuItemSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItemSearch.Click
      ' Mono's shell execute hands no address to a browser, so xdg-open is run with it, quoted as one argument.
      System.Diagnostics.Process.Start("xdg-open", """" & "http://www.bing.com/search?q=" & System.Web.HttpUtility.UrlEncode(TextBoxArtist.Text & "   " & TextBoxTitle.Text).Replace("-", " ").Trim() & """")
   End Sub
End Class
