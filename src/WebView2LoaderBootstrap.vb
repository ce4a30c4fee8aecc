Imports System.IO
Imports System.Reflection
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Démarre le chargeur WebView2 embarqué sans toucher à l’installation WebView2 partagée.
''' </summary>
Public NotInheritable Class WebView2LoaderBootstrap
    ''' <summary>
    ''' Used only to name the extraction folder, so each value gets its own copy of the loader.
    ''' </summary>
    Private Const WebView2SdkVersion As String = "1.0.4078.44"
    Private Shared loaderReady As Boolean
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared lastDiagnosticValue As String = String.Empty

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Retourne la dernière erreur d’extraction ou de configuration du chargeur embarqué.
    ''' </summary>
    Public Shared ReadOnly Property LastDiagnostic As String
        Get
            SyncLock SyncRoot
                Return lastDiagnosticValue
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Prépare WebView2Loader.dll pour la version SDK embarquée et l’architecture Windows.
    ''' </summary>
    Public Shared Function EnsureLoaderReady() As Boolean
        ' Concurrent first calls extract only once; later callers wait here, then return at
        ' the check.
        SyncLock SyncRoot
            If loaderReady Then
                Return True
            End If

            Try
                Dim architecture As String = GetProcessArchitecture()
                ' Must match the embedded resource name exactly, e.g.
                ' WebView2Loader.win-x64.dll.
                Dim resourceName As String = "WebView2Loader." & architecture & ".dll"
                ' For example
                ' %TEMP%\RENRODOR-WebView2Loader\1.0.4078.44\win-x64\WebView2Loader.dll.
                Dim loaderFolder As String = Path.Combine(
                    Path.GetTempPath(),
                    "RENRODOR-WebView2Loader",
                    WebView2SdkVersion,
                    architecture)
                Dim loaderPath As String = Path.Combine(loaderFolder, "WebView2Loader.dll")

                Directory.CreateDirectory(loaderFolder)
                ' Keeps an identical existing copy, which another instance may hold loaded;
                ' any other copy is overwritten, and if it is in use the write fails and the
                ' method returns False.
                ExtractEmbeddedLoader(resourceName, loaderPath)
                ' Must run before the first WebView2 environment is created in this process.
                CoreWebView2Environment.SetLoaderDllFolderPath(loaderFolder)
                loaderReady = True
                lastDiagnosticValue = String.Empty
                Return True
            Catch ex As InvalidOperationException
                ' Le chargeur alternatif n’est défini qu’une fois par processus.
                loaderReady = True
                lastDiagnosticValue = String.Empty
                Return True
            Catch ex As Exception
                ' loaderReady stays False, so the next call retries; this message stays until
                ' a call succeeds.
                lastDiagnosticValue = ex.GetType().Name & ": " & ex.Message
                Return False
            End Try
        End SyncLock
    End Function

    Private Shared Function GetProcessArchitecture() As String
        ' Checked before pointer size because a 64-bit ARM process also has 8-byte pointers.
        If String.Equals(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), "ARM64", StringComparison.OrdinalIgnoreCase) Then
            Return "win-arm64"
        End If

        Return If(IntPtr.Size = 8, "win-x64", "win-x86")
    End Function

    Private Shared Sub ExtractEmbeddedLoader(resourceName As String, loaderPath As String)
        Using resourceStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If resourceStream Is Nothing Then
                Throw New FileNotFoundException("Le chargeur WebView2 embarqué est introuvable pour " & resourceName & ".")
            End If

            Dim loaderBytes As New MemoryStream()
            resourceStream.CopyTo(loaderBytes)
            If File.Exists(loaderPath) AndAlso File.ReadAllBytes(loaderPath).SequenceEqual(loaderBytes.ToArray()) Then
                Return
            End If

            Using destinationStream As New FileStream(loaderPath, FileMode.Create, FileAccess.Write, FileShare.None)
                loaderBytes.WriteTo(destinationStream)
            End Using
        End Using
    End Sub
End Class
