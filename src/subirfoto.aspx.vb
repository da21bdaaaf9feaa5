Imports System.IO

Partial Class privado_subirfoto
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the raw request body as a .jpg under ~/privado/fotos and keeps the generated file name
    ''' in Session("foto").
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Using binReader As New BinaryReader(Me.Context.Request.InputStream)
            ' A request with no body gives an empty array, and an empty file is still written.
            Dim imageBuffer As Byte() = binReader.ReadBytes(Me.Context.Request.ContentLength)
            Dim timestamp As String = Date.Now.ToString()
            ' Replaces the separators of the culture-formatted date so it can be used as a file
            ' name.
            timestamp = timestamp.Replace("/", "_").Replace(":", "-").Replace(" ", "_")
            ' The "N" GUID adds 32 hex digits, so two uploads in the same second still get
            ' distinct names.
            Session("foto") = timestamp & "_" & System.Guid.NewGuid().ToString("N") & ".jpg"
            Dim fileName As String = Path.Combine(Server.MapPath("~/privado/fotos/"), Session("foto").ToString())
            ' CreateNew throws instead of overwriting a file that already exists.
            Using outStream As FileStream = New FileStream(fileName, FileMode.CreateNew, FileAccess.Write)
                Dim binWriter As BinaryWriter = New BinaryWriter(outStream)
                binWriter.Write(imageBuffer)
                outStream.Close()
            End Using
        End Using
    End Sub
End Class
