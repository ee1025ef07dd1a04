' Fetches JavaScript text, normally a named string from a ResourceManager, and runs it in a
' DOMBase browser through Evaluate, EvaluateAsync or ExecuteAsync, passing along any string
' arguments. Every public entry point first copies its settings into the module-level Data through
' SetHelperData and then calls ResourceScript, which reads only Data. A Manager or Culture left
' Nothing in a later call keeps the value stored by an earlier call, so settings carry over. The
' overloads that take a bare path store it in JSResourceData, whose other fields the caller fills
' in beforehand.
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Globalization
Imports System.Text
Imports System.Runtime.CompilerServices
Imports CefSharp

Public Module JSResourceHelper

    Public Structure ResourceData
        Public ScriptPath As String
        Public BaseFolder As String
        Public Manager As ResourceManager
        Public Culture As CultureInfo
    End Structure

    ''' <summary>
    ''' Defaults for the overloads that take only a script path; each of those calls overwrites its
    ''' ScriptPath.
    ''' </summary>
    Public JSResourceData As ResourceData
    Private Data As ResourceData

    ''' <summary>
    ''' Climbs from the application folder to the nearest ancestor named bin and returns that
    ''' folder's parent, so C:\App\bin\Debug gives C:\App. The Static result is computed once and
    ''' then reused.
    ''' </summary>
    Public Function BaseFolder() As String
        Static Result As String = ""
        If Result = "" Then
            Dim Info As New DirectoryInfo(My.Application.Info.DirectoryPath)
            Do Until Info.Name = "bin"
                Info = Info.Parent
            Loop
            Result = Info.Parent.FullName
        End If

        Return Result
    End Function

    ''' <summary>
    ''' CallerFilePath makes the compiler supply the calling source file's path, so this yields the
    ''' folder that file was compiled from, not a runtime location.
    ''' </summary>
    Public ReadOnly Property GetCallerFolder(<CallerFilePath()> Optional Path As String = "") As String
        Get
            Return IO.Path.GetDirectoryName(Path)
        End Get
    End Property

    Public Function EvaluateJS(Browser As DOMBase, ResourceData As ResourceData, ParamArray Args() As String) As Object
        SetHelperData(ResourceData)
        ' A nonzero length converts to True. An empty ParamArray takes the overload that passes no
        ' arguments.
        If Args.Length Then
            Return Browser.Evaluate(ResourceScript(), Args)
        Else
            Return Browser.Evaluate(ResourceScript())
        End If
    End Function

    Public Function EvaluateJS(Browser As DOMBase, ScriptPath As String, ParamArray Args() As String) As Object
        JSResourceData.ScriptPath = ScriptPath
        SetHelperData(JSResourceData)
        If Args.Length Then
            Return Browser.Evaluate(ResourceScript(), Args)
        Else
            Return Browser.Evaluate(ResourceScript())
        End If
    End Function

    Public Function EvaluateJSAsync(Browser As DOMBase, ResourceData As ResourceData, ParamArray Args() As String) As Task(Of JavascriptResponse)
        SetHelperData(ResourceData)
        If Args.Length Then
            Return Browser.EvaluateAsync(ResourceScript(), Args)
        Else
            Return Browser.EvaluateAsync(ResourceScript())
        End If
    End Function

    Public Function EvaluateJSAsync(Browser As DOMBase, ScriptPath As String, ParamArray Args() As String) As Task(Of JavascriptResponse)
        JSResourceData.ScriptPath = ScriptPath
        SetHelperData(JSResourceData)
        If Args.Length Then
            Return Browser.EvaluateAsync(ResourceScript(), Args)
        Else
            Return Browser.EvaluateAsync(ResourceScript())
        End If
    End Function

    Public Sub ExecuteJSAsync(Browser As DOMBase, ResourceData As ResourceData, ParamArray Args() As String)
        SetHelperData(ResourceData)
        If Args.Length Then
            Browser.ExecuteAsync(ResourceScript(), Args)
        Else
            Browser.ExecuteAsync(ResourceScript())
        End If
    End Sub

    Public Sub ExecuteJSAsync(Browser As DOMBase, ScriptPath As String, ParamArray Args() As String)
        JSResourceData.ScriptPath = ScriptPath
        SetHelperData(JSResourceData)
        If Args.Length Then
            Browser.ExecuteAsync(ResourceScript(), Args)
        Else
            Browser.ExecuteAsync(ResourceScript())
        End If
    End Sub

    Private ReadOnly Property IsFromFile As Boolean
        Get
            Return False
        End Get
    End Property

    Private Sub SetHelperData(Helper As ResourceData)
        ' An empty BaseFolder falls back to BaseFolder(). Manager and Culture are replaced only
        ' when given, and IgnoreCase lets resource names match in any letter case.
        If Helper.BaseFolder = "" Then Data.BaseFolder = BaseFolder() Else Data.BaseFolder = Helper.BaseFolder
        If Helper.Manager IsNot Nothing Then Data.Manager = Helper.Manager
        If Data.Manager IsNot Nothing Then Data.Manager.IgnoreCase = True
        If Helper.Culture IsNot Nothing Then Data.Culture = Helper.Culture
        Data.ScriptPath = Helper.ScriptPath
    End Sub

    Private Function ResourceScript() As String
        Dim JSPath As String = ""
        Dim JSText As String = ""

        ' IsFromFile always returns False, so the resource branch runs. In the file branch, a read
        ' failure is printed and an empty string is returned.
        If IsFromFile Then
            JSPath = Path.Combine(Data.BaseFolder, Data.ScriptPath)

            Try
                JSText = IO.File.ReadAllText(JSPath)
            Catch Ex As Exception
                Console.WriteLine(Ex.Message)
            End Try
        Else
            ' The resource name is the file name without its folder or extension, so
            ' scripts/find.js becomes find. When a resource named find_min exists, that one is
            ' used instead.
            JSPath = Path.GetFileNameWithoutExtension(Data.ScriptPath)
            If Data.Manager.GetString($"{JSPath}_min", Data.Culture) IsNot Nothing Then JSPath &= "_min"

            JSText = Data.Manager.GetString(JSPath, Data.Culture)
            ' A missing resource is printed and Nothing is returned. A Nothing Culture makes
            ' GetString use the current UI culture.
            If JSText Is Nothing Then Console.WriteLine($"Cannot find resource file: {JSPath}")
        End If

        Return JSText
    End Function

End Module
