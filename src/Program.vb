''' <summary>
''' Starts the upgrade. A switch (/LiveUpdate, /SkipTranslations, /SkipLogs, /IgnoreErrors,
''' /EmptyRecycleBin, in any case) sets the Updater property of its name; any other argument is
''' the connection string of the database to upgrade.
''' </summary>
Module Program

    Private ReadOnly Switches() As String = {"LiveUpdate", "SkipTranslations", "SkipLogs", "IgnoreErrors", "EmptyRecycleBin"}

    Function Main(ByVal args() As String) As Integer
        Dim DatabaseConnection As String = String.Empty
        Dim SwitchesSet As New Generic.List(Of String)
        For Each Argument As String In args
            Dim Switch As String = Array.Find(Switches, Function(Name) String.Equals("/" & Name, Argument, StringComparison.OrdinalIgnoreCase))
            If Switch Is Nothing Then DatabaseConnection = Argument Else SwitchesSet.Add(Switch)
        Next

        Dim MyUpdater As New Updater(DatabaseConnection)
        Dim bResult As Boolean = False
        ' Without a version the constructor has already traced why.
        If Not IsNothing(MyUpdater.Version) Then
            For Each Switch As String In SwitchesSet
                CallByName(MyUpdater, Switch, CallType.Let, True)
            Next
            bResult = MyUpdater.Execute()
            If Not bResult And MyUpdater.ErrorMessage <> String.Empty Then MyUpdater.Trace(MyUpdater.ErrorMessage)
        End If
        MyUpdater.ReleaseLogFile()
        Return If(bResult, 0, 1)
    End Function

End Module
