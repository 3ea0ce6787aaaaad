Imports System.IO
Imports SolbeLia.SolidWorks.EpdmAddin

Public Class AddinBaseTests

    <Fact>
    Public Sub GenerateAddInCompilesAnAddinBaseWithTheGuid()
        Dim directory As String = NewDirectory()
        ' The profile sits in a different folder from the target, so the last assertion shows that
        ' GenerateAddIn copied it.
        Dim profilePath As String = Path.Combine(NewDirectory(), "p.cwpx")
        File.WriteAllText(profilePath, "<Profile />")
        Dim guid As String = System.Guid.NewGuid().ToString()

        ' Nothing connects in this test, so the port only ends up in the generated constructor.
        Dim results = AddinBase.GenerateAddIn(profilePath, directory, 8731, guid, "TestAddin")

        Assert.Empty(results.Errors)
        Dim addinType As Type = Reflection.Assembly.LoadFrom(Path.Combine(directory, "TestAddin.dll")).GetType("TestAddin")
        Assert.True(GetType(AddinBase).IsAssignableFrom(addinType))
        ' The Guid attribute in the generated source sets the type's GUID. Both strings use the
        ' default lowercase dashed format.
        Assert.Equal(guid, addinType.GUID.ToString())
        Assert.True(File.Exists(Path.Combine(directory, "p.cwpx")))
    End Sub

    <Fact>
    Public Sub GenerateAddInReturnsCompilerErrorsForABadClassName()
        Dim profilePath As String = Path.Combine(NewDirectory(), "p.cwpx")
        File.WriteAllText(profilePath, "<Profile />")

        ' "1 bad" starts with a digit and contains a space, so "public class 1 bad" cannot
        ' compile. The errors come back in the results.
        Dim results = AddinBase.GenerateAddIn(profilePath, NewDirectory(), 8731, System.Guid.NewGuid().ToString(), "1 bad")

        Assert.NotEmpty(results.Errors)
    End Sub

    ''' <summary>
    ''' Friend and Shared so the other test classes can use it to get a fresh, empty folder, given
    ''' by its full path.
    ''' </summary>
    Friend Shared Function NewDirectory() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

End Class
