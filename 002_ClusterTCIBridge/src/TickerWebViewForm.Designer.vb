Partial Public Class TickerWebViewForm

    Private ReadOnly _titleBar As System.Windows.Forms.Panel
    Private ReadOnly _contentPanel As System.Windows.Forms.Panel
    Private ReadOnly _titleLabel As System.Windows.Forms.Label
    Private ReadOnly _speedPanel As System.Windows.Forms.Panel
    Private ReadOnly _speedLabel As System.Windows.Forms.Label
    Private ReadOnly _speedTrackBar As System.Windows.Forms.TrackBar
    Private ReadOnly _speedValueLabel As System.Windows.Forms.Label
    Private ReadOnly _spotPanel As System.Windows.Forms.Panel
    Private ReadOnly _spotLabel As System.Windows.Forms.Label
    Private ReadOnly _spotDownButton As System.Windows.Forms.Button
    Private ReadOnly _spotUpButton As System.Windows.Forms.Button
    Private ReadOnly _spotValueLabel As System.Windows.Forms.Label
    Private ReadOnly _scrollButton As System.Windows.Forms.PictureBox
    Private ReadOnly _onTopButton As System.Windows.Forms.PictureBox
    Private ReadOnly _closeButton As System.Windows.Forms.PictureBox
    Private ReadOnly _resizeGrip As System.Windows.Forms.Panel
    Private ReadOnly _webView As Microsoft.Web.WebView2.WinForms.WebView2
    Private ReadOnly _refreshTimer As System.Windows.Forms.Timer

End Class
