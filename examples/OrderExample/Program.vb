Imports JalvoLia

''' <summary>
''' Opens order 1 of the view Sales.Order, adds a line, saves, reloads and prints the order.
''' </summary>
Module Program
    Sub Main()
        Dim helper As MSSqlHelper = MSSqlHelper.CreateInstance()
        MSSqlHelper.InitGlobalMSSqlHelper(helper.Connection)

        Dim order As Object = New ViewObject("Sales", "Order", Nothing)
        order.LoadRecord(1, True)
        Dim line = order.ExOrderLine.Add()
        line.Item = "Widget"
        line.Qty = 3.0
        line.Price = 2.5
        order.Save()

        order.LoadRecord(1)
        Console.WriteLine($"Order {order.OrderNo} for {order.Customer}")
        For Each l In order.ExOrderLine
            Console.WriteLine($"  {l.LineNo,3} {l.Item,-10} {l.Qty,6} x {l.Price,6} = {l.Amount,8}")
        Next
        Console.WriteLine($"  Total: {order.Total}")
    End Sub
End Module
