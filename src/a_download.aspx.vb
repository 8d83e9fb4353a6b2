Imports System.IO


Public Class streaming_a_download
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Starts hidden and is switched to display:block only when dls equals "ny", the same case that
    ''' builds the MP3 list.
    ''' </summary>
    Public tabStyle As String = "style=""display:none"""
    Private dls As String
    Public cps As String
    Private dpath As String
    Private vpath As String
    Public name As String
    ''' <summary>
    ''' Row template for each file; scanFile replaces __Link, __FileName and __Details with that
    ''' file's values.
    ''' </summary>
    Private listMdl As String = "<li class=""list-group-item"">" + vbCrLf + _
                "<a href=""__Link"" class=""clear"" target=""_blank"">" + vbCrLf + _
                "<strong class=""block"">__FileName</strong>" + vbCrLf + _
                "<small>__Details</small></a></li>"
    Public fileListOrigi As String
    Public fileListMP3 As String

    Public scanCount As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' A missing query parameter makes ToString throw, which jumps to the Catch.
            dls = Request.QueryString("dls").ToString()
            cps = Web.HttpUtility.UrlDecode(Request.QueryString("dl_cps").ToString())
            name = Web.HttpUtility.UrlDecode(Request.QueryString("dl_dn").ToString())
            dpath = Web.HttpUtility.UrlDecode(Request.QueryString("dl_dpath").ToString())
            vpath = Web.HttpUtility.UrlDecode(Request.QueryString("dl_vpath").ToString())
            ' Rejects the folder unless its resolved full path starts with the MUSIC environment
            ' variable's value.
            If Not Path.GetFullPath(dpath + vpath + "\").StartsWith(Environ("MUSIC")) Then Throw New UnauthorizedAccessException()
            scanFile(dpath, vpath, fileListOrigi)
            If dls = "ny" Then
                tabStyle = "style=""display:block"""
                ' Points the second scan at the mp3 subfolder of the same directory.
                vpath = vpath + "\mp3\"
                scanFile(dpath, vpath, fileListMP3)
            End If
        Catch ex As Exception
            ' On any failure both labels fall back to this text, and any list already built keeps
            ' its rows.
            cps = "未知"
            name = "未知"
        End Try
    End Sub

    Private Sub scanFile(ByVal dpath As String, ByVal vpath As String, ByRef fileListObj As String)
        Dim fileName As String
        fileListObj = ""
        For Each fileName In My.Computer.FileSystem.GetFiles(dpath + vpath + "\", FileIO.SearchOption.SearchTopLevelOnly, "*.*")

            ' Size is bytes divided by 1024 twice and rounded to two decimals, e.g. 1,572,864
            ' bytes gives 1.5MB.
            fileListObj += listMdl.Replace("__Link", "../../access_res_music/" + vpath.Replace("\", "/") + "/" + Path.GetFileName(fileName)).Replace("__FileName", Path.GetFileNameWithoutExtension(fileName)).Replace("__Details", "格式:" + Path.GetExtension(fileName) + "<br /> 大小:" & Math.Round(New FileInfo(fileName).Length / 1024 / 1024, 2) & "MB")

        Next
    End Sub

End Class
