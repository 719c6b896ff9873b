' The library's example: open the data layer on a MariaDB loaded with src/Schema.sql, create a
' client and a location, and list them. The port comes from VELBENOR_DB_PORT (default 3306).
Imports VelbeNor

Module Program
    Sub Main()
        Dim settings As New EvvaLinConnectionSettings With {.ServerName = "127.0.0.1", .Database = "velbenor_test",
            .Username = "root", .Password = "", .Port = CInt(If(Environment.GetEnvironmentVariable("VELBENOR_DB_PORT"), "3306"))}
        Dim sql As New ManagedSqlRepository(settings)
        Dim context As New ManagedSqlContext(sql, sql)

        Dim client As New ManagedClient With {.Name = "Example Ltd", .City = "Oslo"}
        context.Clients.Create(client)
        context.Locations.Create(New ManagedLocation With {.ClientId = client.ClientId, .Name = "Head office"})

        For Each c In context.Clients.GetAll()
            Console.WriteLine("{0} {1}", c.ClientId, c.Name)
            For Each l In context.Locations.GetAllClientLocations(c.ClientId)
                Console.WriteLine("  {0} {1}", l.LocationId, l.Name)
            Next
        Next
    End Sub
End Module
