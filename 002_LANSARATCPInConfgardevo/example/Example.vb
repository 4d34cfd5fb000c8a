Imports LANSARA_TCPIn_Conf.gardevo

' Binds a handler to the library's cdrSearchCompletedEventHandler and invokes it.
Module Example

    Sub Main()
        Dim handler As New cdrSearchCompletedEventHandler(AddressOf CdrSearchCompleted)
        handler.Invoke("Example", Nothing)
    End Sub

    Sub CdrSearchCompleted(ByVal sender As Object, ByVal e As cdrSearchCompletedEventArgs)
        Console.WriteLine("cdrSearch completed, sender: " & sender.ToString & ", event args given: " & (e IsNot Nothing).ToString)
    End Sub

End Module
