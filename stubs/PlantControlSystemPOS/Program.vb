''' <summary>
''' Stand-in for the point-of-sale program PlantControlSystemPOS, which the proxy steps aside for:
''' not part of the proxy. It only runs under that process name until Enter is pressed or it is
''' ended. Started with no console input, it runs until it is ended.
''' </summary>
Module Program

    Sub Main()

        Console.WriteLine("PlantControlSystemPOS stand-in running; press Enter to end it.")
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)

    End Sub

End Module
