' Resolves ADO.NET provider factories by invariant name and makes the libraries they need loadable
' from the application directory. GetFactory tries four sources in order: its own cache,
' DbProviderFactories, a DLL matched by name in the shared file map, and a DbProviderFactories
' section of the config file. Every outcome, null included, is cached per name. SetResolvers runs
' once, builds the file-name-to-path map from the home directory and the matching runtimes
' subfolders, and hooks three resolve events that load managed and native libraries from it.
' GetFactoryLock guards that setup and the factory cache, while the resolve handlers lock the
' assembly cache.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Loader
Imports System.Text
Imports System.Threading
Imports System.Xml

Namespace DbCore
    ''' <summary>Dynamically loads factories and assemblies specified by connection strings.</summary>
    Friend NotInheritable Class DynamicAssemblyLoader
        ''' <summary>
        ''' Gates the trace of successful registrations and of each resolve outcome. Failures to
        ''' load or register are written to Trace whether this switch is on or not.
        ''' </summary>
        Friend Shared ReadOnly TraceDynamicAssemblyLoader As New BooleanSwitch(
                                                                        "TraceDynamicAssemblyLoader",
                                                                        "Trace DynamicAssemblyLoader")
        ''' <summary>Home directory.</summary>
        Private Shared ReadOnly Home As String = AppDomain.CurrentDomain.BaseDirectory
        ''' <summary>Deploy dll files</summary>
        Private Shared AssemblyFiles As IDictionary(Of String, String)
        ''' <summary>Loaded assemblies. Only required by AssemblyResolve, whose handlers lock it.</summary>
        Private Shared ReadOnly LoadedAssemblies As IDictionary(Of String, Assembly) _
                                    = New Dictionary(Of String, Assembly)
        ''' <summary>Loaded and registered, or dynamically created instances of <see
        ''' cref="DbProviderFactory"/>.</summary>
        Private Shared ReadOnly LoadedFactories As IDictionary(Of String, DbProviderFactory) _
                                    = New Dictionary(Of String, DbProviderFactory)(
                                                                      StringComparer.OrdinalIgnoreCase)
        ''' <summary>Known factory classes.
        ''' Key is a provider invariant name, value is an assembly qualified type name.</summary>
        Private Shared ReadOnly KnownFactories As IDictionary(Of String, String) _
                                    = New Dictionary(Of String, String)(
                                                                      StringComparer.OrdinalIgnoreCase)
        ''' <summary>Lock object for find binary files</summary>
        Private Shared ReadOnly GetFactoryLock As New Object
        ''' <summary>Indicates that SQL Server spatial types can't be loaded.</summary>
        ''' <remarks>This variable is set 'true' on first failure to load it.</remarks>
        Private Shared _SqlServerTypesNotAvailable As Boolean
        ''' <summary>Installed version of SQL Server spatial types.</summary>
        Private Shared SqlServerTypesVersion As String

        ' Flag indicates that assembly resolvers are set.
        Private Shared ResolversEnabled As Boolean
        ' Flag indicates that known factories are registered.
        Private Shared FactoriesRegistered As Boolean

        ''' <summary>
        ''' Returns the factory for providerName, or null with message set to the reason; message is
        ''' Nothing on success. For example, the first call for a registered name fills the cache,
        ''' and a second call, even in other letter case, is answered from the cache without further
        ''' lookups. Empty or null names throw ArgumentNullException.
        ''' </summary>
        Friend Shared Function GetFactory(providerName As String,
                                           ByRef message As String) _
                                                                   As DbProviderFactory
            If String.IsNullOrEmpty(providerName) Then Throw New ArgumentNullException(
                                                                              NameOf(providerName))
            message = Nothing
            Dim factory As DbProviderFactory = Nothing
            ' The cache ignores case and also holds null results, so a name that failed once is
            ' answered here with a generic "not found" message, whatever the first failure was.
            If LoadedFactories.TryGetValue(providerName, factory) Then
                If factory Is Nothing Then message = $"{providerName} not found"
                Return factory
            End If
            ' Initialize and register.
            SetResolvers()
            ' Empty here, so the locked block below always searches the file map for it.
            Dim assemblyFile As String = Nothing
            ' run time dependency
            Try
                ' Exceptions from the lookup become a message that lists the installed providers,
                ' and the file-based search below still runs and may replace that message.
                DbProviderFactories.TryGetFactory(providerName, factory)
            Catch ex As Exception
                message = GetFactoryException(providerName, ex)
            End Try
            ' A factory already registered with DbProviderFactories needs no file search, so the
            ' lock is taken only to write the cache.
            If factory IsNot Nothing Then
                ConfigureFactory(factory)
                SyncLock GetFactoryLock
                    LoadedFactories(providerName) = factory
                End SyncLock
                Return factory
            End If
            ' Find binary in binary path or in machine or web config file,
            ' and register it with assembly resolvers search in home.
            SyncLock GetFactoryLock
                ' Checked again under the lock: another thread may have resolved the same name
                ' since the first check, and this keeps the file search and registration to one
                ' run per name.
                If LoadedFactories.TryGetValue(providerName, factory) Then Return factory
                If String.IsNullOrEmpty(assemblyFile) Then assemblyFile = FindAssemblyFile(providerName)
                If String.IsNullOrEmpty(assemblyFile) Then
                    ' No matching DLL, so the config file of this assembly is read instead. For a
                    ' code base of C:\app\DbCore.dll the first candidate is
                    ' C:\app\DbCore.dll.config; if that file is missing it becomes
                    ' C:\app\DbCore.exe.config.
                    Dim codeBaseUri As New Uri(Assembly.GetExecutingAssembly.CodeBase)
                    Dim executable As String = codeBaseUri.LocalPath
                    Dim config As String = $"{executable}.config"
                    If Not File.Exists(config) AndAlso
                                         config.EndsWith(".dll.config", StringComparison.OrdinalIgnoreCase) Then
                        config = Path.ChangeExtension(executable, ".exe.config")
                    End If
                    factory = GetFactoryConfigFile(config, providerName)
                    message = If(factory Is Nothing, $"{providerName} not found", Nothing)
                Else
                    Try
                        ' RegisterFactory runs inside this lock and calls SetResolvers, which
                        ' takes the same lock again; Monitor locks are reentrant on one thread, so
                        ' this does not block. An exception, such as a bad image from
                        ' Assembly.LoadFrom, leaves factory null and its text becomes the message.
                        factory = RegisterFactory(providerName, assemblyFile)
                        message = If(factory Is Nothing, $"{providerName} not registered", Nothing)
                    Catch ex As Exception
                        message = ex.Message
                    End Try
                End If
                ' Null is cached too, so later calls for this name stop at the first cache check.
                ConfigureFactory(factory)
                LoadedFactories(providerName) = factory
                Return factory
            End SyncLock
        End Function

        ''' <summary>
        ''' Applies per-provider adjustments after a factory is obtained, chosen by the factory's
        ''' simple type name. The single case looks up a static logger type in the provider's own
        ''' assembly and invokes its parameterless static method. The null-conditional calls make a
        ''' missing type or method a silent no-op.
        ''' </summary>
        Private Shared Sub ConfigureFactory(factory As DbProviderFactory)
            If factory Is Nothing Then Return
            Dim factoryType As Type = factory.GetType
            Select Case factoryType.Name
                Case "SnowflakeDbFactory"
                    Dim sl As Type = factoryType.Assembly _
                                            .GetType("Snowflake.Data.Log.SFLoggerFactory")
                    Dim disableLogger As MethodInfo = sl?.GetMethod("disableLogger")
                    disableLogger?.Invoke(Nothing, Nothing)
            End Select
        End Sub

        ''' <summary>
        ''' Fills KnownFactories from DbProviderFactories once. The early return depends on the
        ''' count, so if the first read finds no rows, every later call reads the table again.
        ''' </summary>
        Friend Shared Sub LoadFactoryClasses()
            If KnownFactories.Count > 0 Then Return
            ' InvariantName and AssemblyQualifiedName are columns of the table GetFactoryClasses
            ' returns.
            Dim factories As DataTable = DbProviderFactories.GetFactoryClasses
            For Each row As DataRow In factories.Rows
                Dim providerName As String = CType(row("InvariantName"), String)
                Dim typeName As String = CType(row("AssemblyQualifiedName"), String)
                KnownFactories(providerName) = typeName
            Next
        End Sub

        ''' <summary>
        ''' Find <paramref name="providerName"/>"xxx.dll" or last part of provider name in home
        ''' directory.
        ''' </summary>
        ''' <param name="providerName">Provider name to search on directory.</param>
        ''' <returns>File name.</returns>
        Private Shared Function FindAssemblyFile _
                                            (ByVal providerName As String) _
                                                             As String
            ' Tries up to three file names in the map built by SetResolvers, so that must have run
            ' first. For "Xx.Yy" the candidates are "Xx.Yy.dll", then "Xx.dll", then
            ' "Xx.YyCore.dll". The map uses the default comparer, so letter case must match
            ' exactly.
            If String.IsNullOrEmpty(providerName) Then Return Nothing
            ' A trailing ".dll" is stripped, so "Xx.Yy.dll" and "Xx.Yy" search the same
            ' candidates.
            If providerName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then _
                providerName = providerName.Substring(0, providerName.Length - 4)
            ' The versioned invariant name maps to the assembly base name; without this, the
            ' second candidate would be "System.Data.SqlServerCe.4.dll".
            If providerName = "System.Data.SqlServerCe.4.0" Then _
                providerName = "System.Data.SqlServerCe"
            ' "xxx.dll"
            Dim assemblyFileName As String = $"{providerName}.dll"
            Dim filePath As String = Nothing
            If AssemblyFiles.TryGetValue(assemblyFileName, filePath) Then Return filePath
            ' "yyy.dll" yyy from providerName = xxx.yyy or xxx.yyyCore
            Dim dot As Int32 = providerName.LastIndexOf("."c)
            ' A name with no dot has only the first candidate.
            If dot < 0 Then Return Nothing
            assemblyFileName = $"{providerName.Substring(0, dot)}.dll"
            If AssemblyFiles.TryGetValue(assemblyFileName, filePath) Then Return filePath
            assemblyFileName = $"{providerName}Core.dll"
            If AssemblyFiles.TryGetValue(assemblyFileName, filePath) Then Return filePath
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns <seealso cref="System.Data.Common.DbProviderFactory"/> from machine config.
        ''' </summary>
        ''' <param name="configFileName">Configuration file full path.</param>
        ''' <param name="providerName">The names of the invariant providers name.</param>
        ''' <returns>Instance of seealso cref="System.Data.Common.DbProviderFactory"/>.</returns>
        Private Shared Function GetFactoryConfigFile(
                                                    configFileName As String,
                                                    providerName As String) _
                                                                            As DbProviderFactory
            ' Takes the type attribute of the first add element whose invariant attribute matches
            ' providerName, ignoring case, and builds the factory from that type. Null is returned
            ' when the file is missing, no element matches, or the type cannot be found.
            Dim factoryTypeName As String = Nothing
            If File.Exists(configFileName) Then
                Dim doc As New XmlDocument
                doc.Load(configFileName)
                ' The leading "//" matches a system.data section at any depth of the document.
                For Each p As XmlNode In doc.SelectNodes("//system.data/DbProviderFactories/add")
                    If String.Equals(p.SelectSingleNode("@invariant").Value, providerName,
                                StringComparison.OrdinalIgnoreCase) Then
                        factoryTypeName = p.SelectSingleNode("@type").Value
                        Exit For
                    End If
                Next
            End If
            If factoryTypeName Is Nothing Then Return Nothing
            ' The one-argument Type.GetType returns null rather than throwing when the type is not
            ' found. Loading the type's assembly can raise the resolve handlers hooked by
            ' SetResolvers.
            Dim factoryType As Type = Type.GetType(factoryTypeName)
            Return If(factoryType Is Nothing,
                            Nothing,
                            GetFactoryFromType(factoryType, providerName))
        End Function

        ''' <summary>
        ''' Any configured SQL Server spatial types version for Framework 4.0 and greater
        ''' would already be configured and we should not attempt to load the versioned spatial
        ''' types.
        ''' But . . . for Framework versions less than 4.0, which have Microsoft.SqlServer.Types
        ''' referenced starting with only version 10, and if the user does not have that or a
        ''' never version deployed, then spatial will not work. This is a WORKAROUND to this.
        ''' </summary>
        ''' <returns>Status.</returns>
        Friend Shared Property SqlServerTypesNotAvailable As Boolean
            Get
                Return _SqlServerTypesNotAvailable
            End Get
            Set(value As Boolean)
                _SqlServerTypesNotAvailable = value
            End Set
        End Property

        ''' <summary>
        ''' Find the highest version of the SqlServerSpatial assembly installed in
        ''' "explicit" MSBuild location:
        ''' %systemroot%[\Microsoft.NET]\assembly\GAC_MSIL\Microsoft.SqlServer.Types.
        ''' </summary>
        ''' <returns>Installed version string (x.x.x.x format) or versionless name or
        '''          null if not found.</returns>
        Friend Shared Function FindInstalledSqlServerTypesVersion() As String
            If Not RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then Return Nothing
            Dim bestVersion As Version = Nothing
            Dim bestName As String = Nothing
            ' Both the newer and the older cache layout are scanned, and the best version is kept
            ' across the two.
            For Each pathSuffix In New String() _
                {
                    "\Microsoft.NET\assembly\GAC_MSIL\Microsoft.SqlServer.Types", "\assembly\GAC_MSIL\Microsoft.SqlServer.Types"
                }
                Dim basePath As String = Environment.ExpandEnvironmentVariables("%systemroot%" & pathSuffix)
                If Directory.Exists(basePath) Then
                    For Each dirName As String In Directory.GetDirectories(basePath)
                        ' Folders without the exact suffix, compared ordinally, are ignored.
                        If dirName.EndsWith("__89845dcd8080cc91", StringComparison.Ordinal) Then
                            Dim folderName As String = Path.GetFileName(dirName).Replace("__89845dcd8080cc91", "")
                            Dim index As Int32 = folderName.IndexOf("_"c)
                            ' Only an underscore after the first character counts, so a name that
                            ' begins with "_" keeps it.
                            If index > 0 Then
                                folderName = folderName.Substring(index + 1)
                            End If
                            Dim folderVersion As Version = Nothing
                            If Version.TryParse(folderName, folderVersion) Then
                                If bestVersion Is Nothing OrElse folderVersion.CompareTo(bestVersion) > 0 Then
                                    bestVersion = folderVersion
                                    bestName = folderName
                                End If
                            ElseIf bestName Is Nothing Then
                                bestName = folderName
                            End If
                        End If
                    Next
                End If
            Next
            Return bestName
        End Function

        ''' <summary>
        ''' Handler for AppDomain.AssemblyResolve. Only the full name is available here, so the
        ''' simple name is derived from it in the shared method.
        ''' </summary>
        Private Shared Function AssemblyResolve(
                                                  sender As Object,
                                                  args As ResolveEventArgs) _
                                                  As Assembly
            ' Both managed handlers take this lock, so cache reads and writes in the shared method
            ' never overlap across threads.
            SyncLock LoadedAssemblies
                Return AssemblyResolve(args.Name, Nothing)
            End SyncLock
        End Function

        ''' <summary>
        ''' Resolves one requested assembly and caches the outcome by full name; a null entry means
        ''' no assembly. Mapped files are loaded from their path first. Two fixed full names get
        ''' special handling, and any other name is retried by its simple name. Callers must hold
        ''' the lock on LoadedAssemblies.
        ''' </summary>
        Private Shared Function AssemblyResolve _
                                                  (
                                                      fullName As String,
                                                      name As String) _
                                                  As Assembly
            Dim resolved As Assembly = Nothing
            ' Cache hits include null, so each full name is attempted at most once per process.
            If LoadedAssemblies.TryGetValue(fullName, resolved) Then Return resolved
            ' reject re-entrance
            LoadedAssemblies(fullName) = Nothing
            If String.IsNullOrEmpty(name) Then
                Dim comma As Int32 = fullName.IndexOf(","c)
                name = If(comma < 0, fullName, fullName.Substring(0, comma))
            End If
            Dim filePath As String = Nothing
            ' Home DLLs are keyed both with and without ".dll", so a simple assembly name matches
            ' them. DLLs from the runtimes folders are keyed the same way; other files only by full name.
            If AssemblyFiles.TryGetValue(name, filePath) Then
                Try
                    ' LoadFile loads the exact mapped path whatever version the request named. A
                    ' failure is traced and leaves resolved null, which is then cached.
                    resolved = Assembly.LoadFile(filePath)
                Catch ex As Exception
                    Trace.WriteLine($"Assembly.LoadFile {filePath}: {ex.Message}")
                End Try
            ElseIf fullName = "Microsoft.SqlServer.Types, Version=10.0.0.0, Culture=neutral, PublicKeyToken=89845dcd8080cc91" Then
                ' This return skips the final cache write, so the null placeholder set above
                ' answers later requests for this name.
                If SqlServerTypesNotAvailable Then Return Nothing
                If SqlServerTypesVersion Is Nothing Then SqlServerTypesVersion = FindInstalledSqlServerTypesVersion()
                name = If(SqlServerTypesVersion Is Nothing, "Microsoft.SqlServer.Types", fullName.Replace("10.0.0.0", SqlServerTypesVersion))
                Try
                    resolved = Assembly.Load(name)
                Catch ex As Exception
                    ' The first failure disables this redirect for every later request.
                    SqlServerTypesNotAvailable = True
                End Try
            ElseIf fullName = "EntityFramework, Version=4.4.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" Then
                ' This exact full name is never resolved, and its null result is cached below.
                resolved = Nothing
            Else
                ' License, satellite resource and unsigned requests are cached as null without any
                ' load attempt. The token check is case-sensitive and must not be at position 0.
                If name.EndsWith("System.Data.SQLite.SEE.License") OrElse
                        name.EndsWith(".resources") OrElse
                        fullName.IndexOf("PublicKeyToken=null") > 0 Then
                    LoadedAssemblies(fullName) = Nothing
                    Return Nothing
                End If
                ' This name is answered null, and the placeholder from above keeps answering it
                ' null.
                If name = "Microsoft.ReportingServices.Interfaces" Then Return Nothing
                ' Retrying by simple name lets a request whose full name carries a version or
                ' token still bind to the available assembly. A bare name is skipped because
                ' loading it again would only raise the same request.
                If name <> fullName Then
                    Try
                        resolved = Assembly.Load(name)
                    Catch ex As Exception
                        Trace.WriteLine($"Assembly.Load     {name}: {ex.Message}")
                    End Try
                End If
            End If
            ' Replaces the placeholder with the final result, which may be null.
            LoadedAssemblies(fullName) = resolved
            If TraceDynamicAssemblyLoader.Enabled Then _
                Trace.WriteLine($"AssemblyResolve   {fullName}{If(resolved Is Nothing, " no", " ok " & resolved.GetName().Version.ToString())}")
            Return resolved
        End Function

        ''' <summary>
        ''' Handler for the default AssemblyLoadContext.Resolving event. AssemblyName already
        ''' supplies the simple name, so no parsing is needed, and it shares the same lock and cache
        ''' as the AppDomain handler.
        ''' </summary>
        Private Shared Function AssemblyResolving _
                                                  (
                                                      loadContext As AssemblyLoadContext,
                                                      name As AssemblyName) _
                                                  As Assembly
            If TraceDynamicAssemblyLoader.Enabled Then _
                Trace.WriteLine($"AssemblyResolve   {name.FullName}")
            SyncLock LoadedAssemblies
                Return AssemblyResolve(name.FullName, name.Name)
            End SyncLock
        End Function

        ''' <summary>
        ''' Loads a native library requested by a managed assembly when the runtime cannot find it.
        ''' libraryName is looked up exactly as given. Home entries cover only *.dll files, while
        ''' runtimes entries cover every file name with its extension. Returning IntPtr.Zero reports
        ''' that the library was not found.
        ''' </summary>
        Private Shared Function ResolvingUnmanagedDll _
                                                  (
                                                      asm As Assembly,
                                                      libraryName As String) _
                                                  As IntPtr
            If TraceDynamicAssemblyLoader.Enabled Then _
                Trace.WriteLine($"ResolvingUnmanagedDll {asm.GetName().Name} => {libraryName}")
            Dim filePath As String = Nothing
            If AssemblyFiles.TryGetValue(libraryName, filePath) Then
                Try
                    Return NativeLibrary.Load(filePath)
                Catch ex As Exception
                    Trace.WriteLine($"NativeLibrary.Load {filePath}: {ex.Message}")
                    Return IntPtr.Zero
                End Try
            End If
            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' Determines the applicable runtimes in their order of precedence.
        ''' </summary>
        Private Shared Sub AddApplicableRuntimeFolders _
                                              (
                                                  folders As ISet(Of String),
                                                  os As String,
                                                  arch As Architecture)
            ' Add the os directory with no arch designator.
            folders.Add(os)
            ' Add the architecture-specific directory.
            Select Case arch
                ' On Linux x64, for example, this adds "linux" and then "linux-x64". An
                ' architecture not listed here adds only the bare OS name.
                Case Architecture.X64
                    folders.Add(os & "-x64")
                Case Architecture.X86
                    folders.Add(os & "-x86")
                Case Architecture.Arm
                    folders.Add(os & "-arm")
                Case Architecture.Arm64
                    folders.Add(os & "-arm64")
            End Select
        End Sub

        ''' <summary>
        ''' Determines the applicable runtimes in their order of precedence.
        ''' </summary>
        Private Shared Function GetApplicableRuntimeFolders() As ISet(Of String)
            ' Only membership is used: LoadRuntimesCore walks folders in directory order, not in
            ' the order of this set. On Linux Arm64 it holds unix, unix-arm64, linux and
            ' linux-arm64.
            Dim runtimeFolders = New HashSet(Of String)()
            ' This is the process architecture, not the operating system architecture.
            Dim arch As Architecture = RuntimeInformation.ProcessArchitecture
            ' Windows yields "win" plus its architecture folder. On an OS matched by no branch the
            ' set stays empty, so no runtimes folder is mapped.
            If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
                AddApplicableRuntimeFolders(runtimeFolders, "win", arch)
            ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.Linux) Then
                AddApplicableRuntimeFolders(runtimeFolders, "unix", arch)
                AddApplicableRuntimeFolders(runtimeFolders, "linux", arch)
            ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.OSX) Then
                AddApplicableRuntimeFolders(runtimeFolders, "unix", arch)
                AddApplicableRuntimeFolders(runtimeFolders, "osx", arch)
            ElseIf RuntimeInformation.IsOSPlatform(OSPlatform.FreeBSD) Then
                AddApplicableRuntimeFolders(runtimeFolders, "unix", arch)
                AddApplicableRuntimeFolders(runtimeFolders, "freebsd", arch)
            End If
            Return runtimeFolders
        End Function

        ''' <summary>
        ''' Works depth first, subfolders before the folder's own files. A file directly in a folder
        ''' therefore overwrites a same-named file deeper below it, for example
        ''' runtimes/win-x64/x.dll over runtimes/win-x64/native/x.dll.
        ''' </summary>
        Private Shared Sub LoadRuntimesCore(folder As String)
            For Each item In Directory.GetDirectories(folder)
                LoadRuntimesCore(item)
            Next item
            For Each filePath In Directory.GetFiles(folder)
                ' Files are keyed by file name with extension, and DLLs also without it. They overwrite home entries of the
                ' same name because the home scan runs first. When the same name exists in several
                ' applicable folders, the one enumerated last wins.
                AssemblyFiles(Path.GetFileName(filePath)) = filePath
                If filePath.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then _
                    AssemblyFiles(Path.GetFileNameWithoutExtension(filePath)) = filePath
            Next filePath
        End Sub

        ''' <summary>
        ''' Only the direct children of "runtimes" are matched against the applicable names,
        ''' case-sensitively. On Windows x64, runtimes/win-x64 is mapped and runtimes/linux-x64 is
        ''' skipped.
        ''' </summary>
        Private Shared Sub LoadRuntimesCore()
            Dim appFolder As String = Home
            Dim runtimesFolder As String = Path.Combine(appFolder, "runtimes")
            If Directory.Exists(runtimesFolder) Then
                Dim applicableRuntimeFolders = GetApplicableRuntimeFolders()
                For Each runtimeFolder In Directory.GetDirectories(runtimesFolder)
                    If applicableRuntimeFolders.Contains(Path.GetFileName(runtimeFolder)) Then
                        LoadRuntimesCore(runtimeFolder)
                    End If
                Next runtimeFolder
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the map from scratch: top-level *.dll files in the home directory first, then
        ''' the runtimes folders, whose entries overwrite same-named home entries.
        ''' </summary>
        Private Shared Sub LoadRuntimes()
            AssemblyFiles = New Dictionary(Of String, String)
            ' GetFiles searches only the top directory here, so DLLs in subfolders of home are
            ' reached only through the runtimes scan.
            For Each filePath As String In Directory.GetFiles(Home, "*.dll")
                AssemblyFiles(Path.GetFileName(filePath)) = filePath
                AssemblyFiles(Path.GetFileNameWithoutExtension(filePath)) = filePath
            Next
            LoadRuntimesCore()
        End Sub

        ''' <summary>
        ''' One-time setup guarded by GetFactoryLock. The flag is set first, so a repeated call,
        ''' including a nested one on the same thread, returns at once.
        ''' </summary>
        Friend Shared Sub SetResolvers()
            SyncLock GetFactoryLock
                If ResolversEnabled Then Return
                ResolversEnabled = True
                ' The map is filled before any handler is hooked, so the handlers never see it
                ' null.
                LoadRuntimes()
                ' Three hooks share the same file map: the AppDomain event and the default load
                ' context event for managed assemblies, and ResolvingUnmanagedDll for native
                ' libraries.
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
                AddHandler AssemblyLoadContext.Default.Resolving, AddressOf AssemblyResolving
                AddHandler AssemblyLoadContext.Default.ResolvingUnmanagedDll, AddressOf ResolvingUnmanagedDll
            End SyncLock
        End Sub

        ''' <summary>
        ''' Registery of all known factories.
        ''' </summary>
        Friend Shared Sub RegisterFactories()
            ' Runs at most once, because the flag is set before any registration. A missing DLL
            ' returns null quietly, and an exception is traced without stopping the remaining
            ' providers.
            If FactoriesRegistered Then Return
            FactoriesRegistered = True
            ' The second argument is a file name looked up in the map, then under home. It can
            ' differ from the provider name, as with MySql.Data.dll.
            TryRegisterKnownFactory("System.Data.Odbc", "System.Data.Odbc.dll")
            TryRegisterKnownFactory("System.Data.SqlClient", "System.Data.SqlClient.dll")
            TryRegisterKnownFactory("Microsoft.Data.SqlClient", "Microsoft.Data.SqlClient.dll")
            TryRegisterKnownFactory("System.Data.SQLite", "System.Data.SQLite.dll")
            TryRegisterKnownFactory("Npgsql", "Npgsql.dll")
            TryRegisterKnownFactory("MySql.Data.MySqlClient", "MySql.Data.dll")
            TryRegisterKnownFactory("MySqlConnector", "MySqlConnector.dll")
            TryRegisterKnownFactory("Oracle.ManagedDataAccess.Client", "Oracle.ManagedDataAccess.dll")
            TryRegisterKnownFactory("IBM.Data.DB2.Core", "IBM.Data.DB2.Core.dll")
            TryRegisterKnownFactory("NuoDb.Data.Client", "NuoDb.Data.ClientCore.dll")
        End Sub

        ''' <summary>
        ''' Catches every exception so that one unloadable provider does not end the registration
        ''' loop.
        ''' </summary>
        Private Shared Sub TryRegisterKnownFactory(providerName As String, fileName As String)
            Try
                RegisterKnownFactory(providerName, fileName)
            Catch ex As Exception
                Trace.WriteLine($"RegisterFactory   {providerName}: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Register <seealso cref="System.Data.Common.DbProviderFactory" /> 
        ''' from <paramref name="fileName"/> without handled exceptions.
        ''' </summary>
        ''' <param name="providerName">The name of the provider.</param>
        ''' <param name="fileName">Relative path of assembly.</param>
        Friend Shared Sub RegisterKnownFactory _
                                        (
                                            providerName As String,
                                            fileName As String)
            ' Exceptions propagate to the caller. A null result is not cached, so GetFactory still
            ' searches for this name later.
            Dim factory As DbProviderFactory = RegisterFactory(providerName, fileName)
            If factory IsNot Nothing Then LoadedFactories(providerName) = factory
        End Sub

        ''' <summary>
        ''' Returns <seealso cref="System.Data.Common.DbProviderFactory" /> from <paramref
        ''' name="fileName"/>,
        ''' and registers it with <paramref name="providerName"/>. If the known <seealso
        ''' cref="System.Data.Common.DbProviderFactory"/> type
        ''' isn't found in the assembly then searches all exported classes of the assembly and
        ''' registers the first found.
        ''' </summary>
        ''' <param name="providerName">The name of the provider.</param>
        ''' <param name="fileName">Relative path of assembly.</param>
        ''' <returns>Registered <seealso cref="System.Data.Common.DbProviderFactory" /> instance or
        '''          null.</returns>
        Friend Shared Function RegisterFactory _
                                        (
                                            providerName As String,
                                            fileName As String) _
                                        As DbProviderFactory
            ' SetResolvers is called first so that the file map exists for the lookup below.
            If String.IsNullOrEmpty(providerName) OrElse
                    String.IsNullOrEmpty(fileName) Then Return Nothing
            SetResolvers()
            ' Find full path filename.
            Dim pfn As String = Nothing
            ' A file name known to the map, with or without ".dll", takes its mapped path.
            ' Anything else is combined with the home directory and must exist there.
            If AssemblyFiles.TryGetValue(fileName, pfn) Then
                fileName = pfn
            Else
                fileName = Path.Combine(Home, fileName)
                If Not File.Exists(fileName) Then Return Nothing
            End If
            Dim providerAssembly As Assembly = Assembly.LoadFrom(fileName)
            ' The known type name comes from the loaded assembly's simple name, not from
            ' providerName. For example, file MySql.Data.dll has assembly name "MySql.Data", which
            ' selects MySqlClientFactory.
            Dim factoryTypeName As String = GetDbProviderFactoryName(providerAssembly.GetName().Name)
            If factoryTypeName IsNot Nothing Then
                Dim factoryType As Type = providerAssembly.GetType(factoryTypeName)
                If factoryType IsNot Nothing Then
                    Dim factory = GetFactoryFromType(factoryType, providerName)
                    If factory IsNot Nothing Then Return factory
                End If
            End If
            ' If not found by the known type name, search all classes that end with "Factory".
            For Each exportedType As Type In providerAssembly.GetExportedTypes()
                ' Fallback scan of exported types whose names end with "Factory", matched
                ' case-sensitively. The first type with a usable Instance field, in
                ' GetExportedTypes order, wins.
                If exportedType.Name.EndsWith("Factory", StringComparison.Ordinal) Then
                    Dim factory = GetFactoryFromType(exportedType, providerName)
                    If factory IsNot Nothing Then Return factory
                End If
            Next
            Trace.WriteLine($"RegisterFactory   {providerName}: factory not found")
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps an assembly simple name to the full name of its factory type. Several entries also
        ''' accept the invariant-name spelling. Any other name returns null, which sends
        ''' RegisterFactory to its exported-type scan.
        ''' </summary>
        Private Shared Function GetDbProviderFactoryName _
                                       (assemblyName As String) As String
            Select Case assemblyName
                Case "System.Data.SqlClient"
                    Return "System.Data.SqlClient.SqlClientFactory"
                Case "Microsoft.Data.SqlClient"
                    Return "Microsoft.Data.SqlClient.SqlClientFactory"
                Case "System.Data.SQLite"
                    Return "System.Data.SQLite.SQLiteFactory"
                Case "Npgsql"
                    Return "Npgsql.NpgsqlFactory"
                Case "MySqlConnector"
                    Return "MySqlConnector.MySqlConnectorFactory"
                Case "System.Data.Odbc"
                    Return "System.Data.Odbc.OdbcFactory"
                Case "System.Data.OleDb"
                    Return "System.Data.OleDb.OleDbFactory"
                Case "MySql.Data", "MySql.Data.MySqlClient"
                    Return "MySql.Data.MySqlClient.MySqlClientFactory"
                Case "Oracle.ManagedDataAccess", "Oracle.ManagedDataAccess.Client"
                    Return "Oracle.ManagedDataAccess.Client.OracleClientFactory"
                Case "Oracle.DataAccess", "Oracle.DataAccess.Client"
                    Return "Oracle.DataAccess.Client.OracleClientFactory"
                Case "IBM.Data.DB2.Core"
                    Return "IBM.Data.DB2.Core.DB2Factory"
                Case "IBM.Data.DB2"
                    Return "IBM.Data.DB2.DB2Factory"
                Case "NuoDb.Data.Client"
                    Return "NuoDb.Data.Client.NuoDbProviderFactory"
                Case "NuoDb.Data.ClientCore"
                    Return "NuoDb.Data.Client.NuoDbProviderFactory"
                Case "Snowflake.Data", "Snowflake.Data.Client"
                    Return "Snowflake.Data.Client.SnowflakeDbFactory"
                Case "System.Data.SqlServerCe", "System.Data.SqlServerCe.4.0"
                    Return "System.Data.SqlServerCe.SqlCeProviderFactory"
                Case "Galtario.Data.Web"
                    Return "Galtario.Data.Web.HttpDbFactory"
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Suppresses trace messages of SQLite while its factory instance is created.
        ''' </summary>
        ''' <returns>Value.</returns>
        Friend Shared Property HideSQLiteMessage As Boolean = True

        ''' <summary>
        ''' Returns the singleton DbProviderFactory by <paramref name="factoryType"/>, and registers it
        ''' with <paramref name="providerName"/>.
        ''' </summary>
        ''' <param name="factoryType">Controls an instance of DbProviderFactory.</param>
        ''' <param name="providerName">The names of the invariant providers name.</param>
        ''' <returns>The DbProviderFactory instance.</returns>
        Private Shared Function GetFactoryFromType(
                                                  factoryType As Type,
                                                  providerName As String) _
                                                                            As DbProviderFactory
            ' Only a public static field named Instance declared on this very type counts; an
            ' inherited one is not found. The field's declared type must derive from
            ' DbProviderFactory, otherwise null is returned.
            Dim instanceField As FieldInfo =
                                      factoryType.GetField("Instance", BindingFlags.DeclaredOnly Or
                                                                      BindingFlags.Static Or
                                                                      BindingFlags.Public)
            If instanceField Is Nothing OrElse
                                        Not instanceField.FieldType.IsSubclassOf _
                                                                 (
                                                                     GetType(DbProviderFactory)) _
                                            Then Return Nothing
            Dim instance As Object
            Dim factory As DbProviderFactory
            ' Applies only to the exact provider name "System.Data.SQLite". All listeners are
            ' copied, the collection is cleared, and the Finally block adds them back in their
            ' original order even when reading the field throws.
            If HideSQLiteMessage AndAlso providerName = "System.Data.SQLite" Then
                ' Suppress trace messages while the instance is created.
                Dim listeners = New List(Of TraceListener)
                For i As Int32 = 0 To Trace.Listeners.Count - 1
                    listeners.Add(Trace.Listeners(i))
                Next
                Trace.Listeners.Clear()
                Try
                    ' Reading a static field runs the type's static initializer, which is where
                    ' messages would be emitted while creating the instance.
                    instance = instanceField.GetValue(Nothing)
                Finally
                    For i As Int32 = 0 To listeners.Count - 1
                        Trace.Listeners.Add(listeners(i))
                    Next
                End Try
            Else
                instance = instanceField.GetValue(Nothing)
            End If
            ' An instance that is not a DbProviderFactory gives null rather than an exception.
            factory = TryCast(instance, DbProviderFactory)
            If factory IsNot Nothing Then
                Try
                    ' If registration throws, the error is traced and null is returned, so a
                    ' factory that cannot be registered is never handed out.
                    DbProviderFactories.RegisterFactory(providerName, factory)
                    If TraceDynamicAssemblyLoader.Enabled _
                                                               Then Trace.WriteLine _
                                                               (
                                                                   $"RegisterFactory   {providerName} ok")
                    Return factory
                Catch ex As Exception
                    Trace.WriteLine($"RegisterFactory   {providerName}: {ex.Message}")
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the text returned as GetFactory's message. It has the form "GetFactory Foo
        ''' Exception: &lt;text&gt; Installed .NET Providers: A,B Executable: &lt;path&gt;", where
        ''' the path is the local path of this assembly's code base.
        ''' </summary>
        Private Shared Function GetFactoryException(
                                                       providerName As String,
                                                       ex As Exception) _
                                                       As String
            Dim codeBaseUri As New Uri(Assembly.GetExecutingAssembly.CodeBase)
            Dim executable As String = codeBaseUri.LocalPath
            Return String.Format(CultureInfo.InvariantCulture, "GetFactory {0} Exception: {1}", providerName, ex.Message) &
                GetNetProviderList() & " Executable: " & executable
        End Function

        ''' <summary>
        ''' Joins the invariant names of all registered providers with commas. For rows A and B the
        ''' builder holds "A,B," and the last character is then removed, giving "A,B".
        ''' </summary>
        Private Shared Function GetNetProviderList() As String
            Dim providers = DbProviderFactories.GetFactoryClasses
            Dim s = New StringBuilder()
            s.Append(" Installed .NET Providers: ")
            For Each row As DataRow In providers.Rows
                s.Append(CStr(row("InvariantName")))
                s.Append(","c)
            Next
            s.Remove(s.Length - 1, 1)
            Return s.ToString
        End Function
    End Class


End Namespace
