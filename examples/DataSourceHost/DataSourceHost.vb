' Example of the host's part of the data-source API: finds the plug-ins, drives one and prints its tables.
Module DataSourceHost

    ''' <summary>
    ''' Prints each table when the source reports a change; SyncLock Me keeps one table's header and
    ''' rows together if two reports are printed at once.
    ''' </summary>
    Private Class Listener
        Implements IDataSourceEvents

        Public Sub OnTableChanged(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnTableChanged
            ' Looks the table up by name on the sender, which must be the IDataSource; a name that
            ' yields Nothing is skipped.
            Dim t As DataTable = CType(sender, IDataSource).GetTable(e.TableName)
            If (t Is Nothing) Then Return
            SyncLock Me
                Console.WriteLine("Table " & e.TableName & ": " & String.Join(" | ", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                For Each r As DataRow In t.Rows
                    Console.WriteLine("  " & String.Join(" | ", r.ItemArray))
                Next
            End SyncLock
        End Sub

        Public Sub OnUpdateError(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnUpdateError
            Console.WriteLine("Error: " & e.Exception.Message)
        End Sub
    End Class

    ' Every class in the assemblies beside this program that carries DataSourceAttribute.
    Function FindDataSources() As List(Of DataSourceAttribute)
        ' Searches only the program's own folder.
        Dim a As New List(Of DataSourceAttribute)
        For Each szFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            For Each t As Type In Assembly.LoadFrom(szFile).GetExportedTypes()
                Dim d As DataSourceAttribute = t.GetCustomAttribute(Of DataSourceAttribute)()
                If (d IsNot Nothing) Then
                    ' Records the class on the attribute instance so Main can create it with
                    ' Activator.CreateInstance.
                    d.Type = t
                    a.Add(d)
                End If
            Next
        Next
        Return a
    End Function

    Function Main(args() As String) As Integer
        Dim a As List(Of DataSourceAttribute) = FindDataSources()
        ' The length test sits inside the predicate so that, with fewer than two arguments,
        ' nothing matches and usage is printed; the name must equal FriendlyName exactly, case
        ' included.
        Dim d As DataSourceAttribute = a.FirstOrDefault(Function(x) args.Length >= 2 AndAlso x.FriendlyName = args(0))
        If (d Is Nothing) Then
            Console.WriteLine("DataSourceHost <" & String.Join("|", a.Select(Function(x) x.FriendlyName)) & "> <file or URL> [property=value ...]")
            Return 1
        End If

        Dim source As IDataSource = CType(Activator.CreateInstance(d.Type), IDataSource)
        ' With IsURLFilename set and an existing file named, the path becomes an absolute file
        ' URI. Otherwise the argument must already be an absolute URI, because New Uri throws on a
        ' relative string.
        source.Configure(If(d.IsURLFilename AndAlso File.Exists(args(1)), New Uri(Path.GetFullPath(args(1))), New Uri(args(1))))
        For Each p As String In args.Skip(2)
            ' Splits at the first '=', so a value may contain '='; an argument without '=' gives i
            ' = -1, and Substring(0, -1) throws.
            Dim i As Integer = p.IndexOf("="c)
            source.SetProperty(p.Substring(0, i), p.Substring(i + 1))
        Next

        ' The host keeps the settings and restores them into a new instance.
        Dim szState As String = source.GetStateXML()
        Console.WriteLine("State: " & szState)
        source = CType(Activator.CreateInstance(d.Type), IDataSource)
        ' The second instance is configured from the XML alone, so the next line shows only what
        ' GetStateXML kept.
        source.Configure(szState)
        Console.WriteLine(d.FriendlyName & " (" & d.Type.FullName & ") on " & source.GetURL().ToString() & "; properties: " & String.Join(", ", source.GetPropertyNames().Select(Function(n) n & "=" & source.GetProperty(n))))

        ' Callbacks start once the listener is set; SetCallback(Nothing) after Enter detaches it
        ' before Main returns.
        source.SetCallback(New Listener)
        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        source.SetCallback(Nothing)
        Return 0
    End Function
End Module
