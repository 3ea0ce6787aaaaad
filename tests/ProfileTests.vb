Imports System.IO
Imports SolbeLia.CustomWorks

Public Class ProfileTests

    <Fact>
    Public Sub SavedProfileLoadsBackWithItsSections()
        Dim path As String = IO.Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ' Saving and then loading the same file round-trips the profile.
        TwoFeatureProfile().Save(path)

        ' Assert.Single fails unless exactly one section comes back, and IsType needs exactly
        ' FeatureSection.
        Dim section As FeatureSection = Assert.IsType(Of FeatureSection)(Assert.Single(Profile.Load(path).Sections))

        Assert.Equal("Drawings", section.Name)
        Assert.Equal({"a.txt", "b.txt"}, section.Features.Select(Function(f) f.Name))
    End Sub

    <Fact>
    Public Sub BuildFeaturesWritesOneFilePerFeature()
        Dim directory As String = AddinBaseTests.NewDirectory()
        ' An older a.txt already exists, so BuildFeatures must overwrite it.
        File.WriteAllText(Path.Combine(directory, "a.txt"), "older")

        TwoFeatureProfile().BuildFeatures(directory)

        Assert.Equal("text of a", File.ReadAllText(Path.Combine(directory, "a.txt")))
        Assert.Equal("text of b", File.ReadAllText(Path.Combine(directory, "b.txt")))
        ' Two files: a.txt overwritten in place and b.txt newly written, with nothing else added.
        Assert.Equal(2, System.IO.Directory.GetFiles(directory).Length)
    End Sub

    <Fact>
    Public Sub LoadingAFileThatIsNoProfileThrows()
        Dim path As String = IO.Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ' This is well-formed XML, but its root is Drawing rather than Profile.
        File.WriteAllText(path, "<Drawing />")

        Assert.Throws(Of InvalidOperationException)(Sub() Profile.Load(path))
    End Sub

    ''' <summary>
    ''' One "Drawings" section with a.txt and b.txt, whose texts are "text of a" and "text of b".
    ''' Tests in several classes assert exactly these names and texts.
    ''' </summary>
    Friend Shared Function TwoFeatureProfile() As Profile
        Dim section As New FeatureSection With {.Name = "Drawings"}
        section.Features.Add(New Feature With {.Name = "a.txt", .Text = "text of a"})
        section.Features.Add(New Feature With {.Name = "b.txt", .Text = "text of b"})
        Dim profile As New Profile
        profile.Sections.Add(section)
        Return profile
    End Function

End Class
