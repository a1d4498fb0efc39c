' Builds the theme "ocean" from six colours into a temporary copy of the site's css folder
' (001_QualeTo/src/css) and prints the new stylesheet. Run it with MONO_IOMAP=all from the repository.
Imports System.IO

Module Program
    Sub Main(ByVal args As String())
        ' The default path is relative to the working directory, so the example finds the site
        ' only when run from the repository.
        Dim site = If(args.Length > 0, args(0), Path.Combine("001_QualeTo", "src"))
        ' Format "N" gives 32 hex digits with no hyphens, so each run copies into a fresh folder
        ' and File.Copy never meets an existing file.
        Dim root = Path.Combine(Path.GetTempPath(), "themes" & Guid.NewGuid().ToString("N"))
        For Each file In Directory.GetFiles(Path.Combine(site, "css", "template"), "*", SearchOption.AllDirectories)
            ' Drops the template folder and its separator from each path. With site
            ' 001_QualeTo/src, the file 001_QualeTo/src/css/template/img/a.png lands at
            ' root/css/template/img/a.png.
            Dim target = Path.Combine(root, "css", "template", file.Substring(Path.Combine(site, "css", "template").Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim theme As New Xml.XmlDocument
        theme.LoadXml("<theme name=""ocean""><color code=""window"" value=""E8F4FA"" /><color code=""header"" value=""005F73"" /><color code=""text"" value=""10202A"" />" &
                      "<color code=""link"" value=""0A9396"" /><color code=""border"" value=""94D2BD"" /><color code=""selectdark"" value=""001219"" /></theme>")
        Dim builder As New ThemeBuilder.Builder With {.root = root & Path.DirectorySeparatorChar}
        builder.buildTheme(theme.DocumentElement)
        Console.WriteLine(IO.File.ReadAllText(Path.Combine(root, "css", "theme", "ocean", "theme.css")))
        Console.WriteLine("Images: " & String.Join(", ", Directory.GetFiles(Path.Combine(root, "css", "theme", "ocean", "images")).Select(AddressOf Path.GetFileName)))
    End Sub
End Module
