Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tdoc As New System.Xml.XmlDocument
        tdoc.XmlResolver = Nothing
        tdoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\\DDNS Enterprise Client\\norverix.xml")
        Try
            Dim settingsNode = tdoc.SelectSingleNode("main/settings")
            If settingsNode IsNot Nothing Then
                ' The URL is the first child of main/settings; if it has no children, the
                ' exception is swallowed and the box stays empty.
                TextBox1.Text = settingsNode.ChildNodes(0).InnerText
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If TextBox1.Text.StartsWith("http://") Or TextBox1.Text.StartsWith("https://") Then

        Else
            MsgBox("URL must start with http:// or https://", vbCritical)
            Return
        End If
        If TextBox1.Text.EndsWith("/") Then
            MsgBox("URL must not end with /", vbCritical)
            Return
        End If
        ' The file is reloaded so only the first child's text changes and other stored settings
        ' are kept.
        Dim tdoc As New System.Xml.XmlDocument
        tdoc.XmlResolver = Nothing
        tdoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\\DDNS Enterprise Client\\norverix.xml")
        Dim settingsNode = tdoc.SelectSingleNode("main/settings")
        ' Without main/settings, nothing is saved and no message appears.
        If settingsNode IsNot Nothing Then
            settingsNode.ChildNodes(0).InnerText = TextBox1.Text
            tdoc.Save(AppDomain.CurrentDomain.BaseDirectory & "\\DDNS Enterprise Client\\norverix.xml")
            MsgBox("The URL was updated.", vbInformation)
            Me.Refresh_Box()
        End If
    End Sub

    ''' <summary>
    ''' End stops the whole process at once.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        End

    End Sub
    Public Function Refresh_Box()
        Dim tdoc As New System.Xml.XmlDocument
        tdoc.XmlResolver = Nothing
        tdoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\\DDNS Enterprise Client\\norverix.xml")
        Try
            Dim settingsNode = tdoc.SelectSingleNode("main/settings")
            If settingsNode IsNot Nothing Then
                TextBox1.Text = settingsNode.ChildNodes(0).InnerText
            End If
        Catch ex As Exception

        End Try
    End Function
End Class
