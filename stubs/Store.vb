' Part of the SQL Server stand-in (TdsServer): its two tables in one JSON file. "Documentos" holds each
' document's invoice JSON (CAMPO) under its serie and numero; "UPDATEFEL" holds the eight values that
' UPDATEFEL stored for each document.
Imports System.IO
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes

Public Class Store
    Private ReadOnly path As String

    Public Sub New(path As String)
        Me.path = path
    End Sub

    Private Function Load() As JsonObject
        If Not File.Exists(path) Then Return New JsonObject From {{"Documentos", New JsonArray()}, {"UPDATEFEL", New JsonArray()}}
        Return JsonNode.Parse(File.ReadAllText(path)).AsObject()
    End Function

    Private Sub Save(tables As JsonObject)
        File.WriteAllText(path, tables.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True, .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}))
    End Sub

    Private Shared Function Matches(row As JsonNode, serie As String, numero As String) As Boolean
        Return row("serie").ToString() = serie AndAlso row("numero").ToString() = numero
    End Function

    ''' <summary>Adds a document: SP_GET_FACTURAS_UN gives its JSON as CAMPO.</summary>
    Public Sub Put(serie As String, numero As String, json As String)
        SyncLock Me
            Dim tables = Load()
            tables("Documentos").AsArray().Add(New JsonObject From {{"serie", serie}, {"numero", numero}, {"CAMPO", JsonNode.Parse(json)}})
            Save(tables)
        End SyncLock
    End Sub

    ''' <summary>SP_GET_FACTURAS_UN: the CAMPO of each stored document with this serie and numero.</summary>
    Public Function Documents(serie As String, numero As String) As List(Of String)
        SyncLock Me
            Return Load()("Documentos").AsArray().Where(Function(row) Matches(row, serie, numero)).Select(Function(row) row("CAMPO").ToJsonString()).ToList()
        End SyncLock
    End Function

    ''' <summary>UPDATEFEL: stores its values for the document serie + numero, replacing what was stored before.</summary>
    Public Sub UpdateFel(values As Dictionary(Of String, Object))
        SyncLock Me
            Dim tables = Load()
            Dim rows = tables("UPDATEFEL").AsArray()
            Dim row As New JsonObject
            For Each name In {"serie", "numero", "serieFel", "documentoFel", "FechaHoraCertificacion", "uuid", "descripcion", "documento"}
                Dim value = values("@" & name)
                row(name) = If(TypeOf value Is Integer, JsonValue.Create(CInt(value)), JsonValue.Create(CStr(value)))
            Next
            Dim old = rows.FirstOrDefault(Function(r) Matches(r, row("serie").ToString(), row("numero").ToString()))
            If old IsNot Nothing Then rows.Remove(old)
            rows.Add(row)
            Save(tables)
        End SyncLock
    End Sub

    ''' <summary>What UPDATEFEL stored for the document, or Nothing.</summary>
    Public Function Stored(serie As String, numero As String) As JsonNode
        SyncLock Me
            Return Load()("UPDATEFEL").AsArray().FirstOrDefault(Function(row) Matches(row, serie, numero))
        End SyncLock
    End Function
End Class
