Imports System.IO
Imports SolbeLia.CustomWorks
Imports SolbeLia.ProfileEditor
Imports SolbeLia.ProfileEditor.StandaloneApplication

Public Class ProfileEditorTests

    <Fact>
    Public Sub ModeFactoryCreatesTheProfileEditorModeWithItsProfile()
        Dim path As String = IO.Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ProfileTests.TwoFeatureProfile().Save(path)
        ' ModeFactory is given the assembly that holds ProfileEditorMode to search for mode types.
        Dim factory As New ModeFactory(Nothing, GetType(ProfileEditorMode).Assembly)
        factory.Initialize("StandaloneApplication")

        ' Name "ProfileEditor" is also what ViewFactory would append "View" to when looking up the
        ' mode's view type.
        Dim mode As ProfileEditorMode = Assert.IsType(Of ProfileEditorMode)(factory.CreateMode("ProfileEditor", path))

        Assert.Equal("ProfileEditor", mode.Name)
        ' The mode lists the features of the profile's single section in saved order.
        Assert.Equal({"a.txt", "b.txt"}, mode.Features.Select(Function(f) f.Name))
    End Sub

    <Fact>
    Public Sub NewProfileIsSavedAndBuildsItsFeatures()
        ' An empty path starts a profile that has not been saved yet. After Save, Path holds the
        ' file it was saved to.
        Dim mode As New ProfileEditorMode(Nothing, String.Empty)
        mode.Features.Add(New Feature With {.Name = "a.txt", .Text = "text of a"})
        Dim saved As Boolean = False
        AddHandler mode.ProfileSaved, Sub() saved = True
        Dim directory As String = AddinBaseTests.NewDirectory()
        Dim path As String = IO.Path.Combine(directory, "p.cwpx")

        mode.Save(path)
        mode.BuildFeatures(directory)

        Assert.True(saved)
        Assert.Equal(path, mode.Path)
        ' Loading the saved file back shows that the added feature went into a single
        ' FeatureSection.
        Assert.Equal("a.txt", Profile.Load(path).Sections.OfType(Of FeatureSection)().Single().Features.Single().Name)
        Assert.Equal("text of a", File.ReadAllText(IO.Path.Combine(directory, "a.txt")))
    End Sub

    <Fact>
    Public Sub RunPendingTasksRunsTheQueueInOrder()
        Dim editor As New SolbeLia.ProfileEditor.Application(Nothing)
        Dim log As New List(Of String)
        editor.EnqueueTask(Sub(token) log.Add("first"), "first", Sub() log.Add("first completed"), Nothing, False)
        ' The second task throws, so its failure handler runs instead of its completion handler.
        editor.EnqueueTask(Sub(token) Throw New InvalidOperationException(), "second", Sub() log.Add("second completed"), Sub(ex) log.Add("second failed"), False)
        editor.EnqueueTask(Sub(token) log.Add("third"), "third", Nothing, Nothing, False)

        editor.RunPendingTasks()

        ' Each completion handler runs right after its own task, before the next one starts. The
        ' second task's failure is handled and does not stop the third, which has no handlers and
        ' logs only itself.
        Assert.Equal({"first", "first completed", "second failed", "third"}, log)
        ' A failure with no handler is thrown on to the caller.
        editor.EnqueueTask(Sub(token) Throw New InvalidOperationException(), "fourth", Nothing, Nothing, False)
        Assert.Throws(Of InvalidOperationException)(Sub() editor.RunPendingTasks())
    End Sub

End Class
