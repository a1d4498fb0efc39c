Imports System.IO
Imports Xunit

Public Class BuilderTests
    <Fact>
    Public Sub ThemeHasTheNewColoursAndItsImages()
        Dim repo = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs from the output folder until it reaches the folder that holds
        ' Backend.sln.
        Do Until File.Exists(Path.Combine(repo, "Backend.sln"))
            repo = Path.GetDirectoryName(repo.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim template = Path.Combine(repo, "001_QualeTo", "src", "css", "template")
        ' A new GUID-named folder in temp keeps each run's files apart.
        Dim root = Path.Combine(Path.GetTempPath(), "themes" & Guid.NewGuid().ToString("N"))
        For Each file In Directory.GetFiles(template, "*", SearchOption.AllDirectories)
            ' Each template file keeps its path below template, placed under css/template of the
            ' temporary root.
            Dim target = Path.Combine(root, "css", "template", file.Substring(template.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim theme As New Xml.XmlDocument
        theme.LoadXml("<theme name=""ocean""><color code=""window"" value=""E8F4FA"" /><color code=""header"" value=""005F73"" /><color code=""text"" value=""10202A"" />" &
                      "<color code=""link"" value=""0A9396"" /><color code=""border"" value=""94D2BD"" /><color code=""selectdark"" value=""001219"" /></theme>")
        ' The root is given ending in a separator, as the builder receives it here.
        Dim builder As New ThemeBuilder.Builder With {.root = root & Path.DirectorySeparatorChar}
        builder.buildTheme(theme.DocumentElement)

        ' The built theme is written to css/theme/ocean, where ocean is the theme element's name.
        Dim css = File.ReadAllText(Path.Combine(root, "css", "theme", "ocean", "theme.css"))
        Assert.Contains("body { background: #E8F4FA; color: #10202A; }", css)
        ' The selectdark colour is used together with an image from the theme's own images folder.
        Assert.Contains(".dbSelect { background: #001219 url(../ocean/images/selectdarkbg.png); }", css)
        Using image As New Drawing.Bitmap(Path.Combine(root, "css", "theme", "ocean", "images", "selectdarkbg.png"))
            ' The generated selectdarkbg.png must be 4 pixels wide.
            Assert.Equal(4, image.Width)
        End Using
        Assert.True(File.Exists(Path.Combine(root, "css", "theme", "ocean", "images", "window.png")))
        ' The temporary copy and the built theme are deleted together.
        Directory.Delete(root, True)
    End Sub
End Class
