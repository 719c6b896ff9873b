' Read-write connection settings: server, port, database, web and database credentials and user
' id, plus encryption, slow-link, compression and pooling switches with a pool maximum.
Imports System

Public Interface IEvvaLinConnectionSettings
    Property WebPassword As String
    Property WebUsername As String
    Property UserID As Integer
    Property Username As String
    Property Password As String
    Property Encrypt() As Boolean
    Property SlowLink() As Boolean
    Property Compression() As Boolean
    Property ServerName() As String
    Property Port() As Integer
    Property Database() As String
    Property Pooling() As Boolean
    Property MaxPool() As Integer
End Interface
