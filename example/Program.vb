Imports VisualFarm

''' <summary>
''' The host's part: opens one of the library's windows against a database and, for the paddock
''' selector, prints the paddock chosen.
''' </summary>
Module Program

    <STAThread>
    Function Main(ByVal args() As String) As Integer
        Dim window As Object = Nothing
        If args.Length = 2 Then
            Select Case args(1)
                Case "selector" : window = New PaddockSelectorWindow
                Case "mover" : window = New AnimalMoverWindow
                Case "density" : window = New PaddockDensityWindow
                Case "setup" : window = New SB_WPF.SetupPaddocksWindow
            End Select
        End If
        If window Is Nothing Then
            Console.WriteLine("usage: VisualFarmExample ""<connection string>"" selector|mover|density|setup")
            Return 1
        End If
        window.ConnString = args(0)
        window.ShowDialog()
        If TypeOf window Is PaddockSelectorWindow Then Console.WriteLine(window.SelectedPaddock)
        Return 0
    End Function

End Module
