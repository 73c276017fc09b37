' Builds nested dynamic objects from sobj records: a record with a Parent is stored as
' exo(Parent)(o)(f) = v, and one without as exo(o)(f) = v.
Imports System.Dynamic

Module _expando
    ''' <summary>
    ''' ex and ev keep the inner objects made most recently, and keys that already exist add into
    ''' these, so records that share a parent or an o must arrive together.
    ''' </summary>
    Dim ex As ExpandoObject
    Dim ev As ExpandoObject

    Function GetElement(exo As ExpandoObject, prop As sobj) As ExpandoObject
        With prop
            If Not IsNothing(.Parent) Then
                ' With no match, the default pair is returned, and its Key is Nothing.
                If IsNothing(exo.Where(Function(x) x.Key = .Parent).FirstOrDefault.Key) Then
                    ex = New ExpandoObject()
                    ev = New ExpandoObject()
                    ex.TryAdd(.f, .v)
                    ev.TryAdd(.o, ex)
                    exo.TryAdd(.Parent, ev)
                Else
                    If IsNothing(ev.Where(Function(x) x.Key = .o).FirstOrDefault.Key) Then
                        ex = New ExpandoObject()
                        ex.TryAdd(.f, .v)
                        ev.TryAdd(.o, ex)
                    Else
                        ex.TryAdd(.f, .v)
                    End If
                End If
            Else
                If exo.Count = 0 Or IsNothing(exo.Where(Function(x) x.Key = .o).FirstOrDefault.Key) Then
                    ex = New ExpandoObject()
                    ex.TryAdd(.f.ToString, .v)
                    exo.TryAdd(.o, ex)
                Else
                    ex.TryAdd(.f, .v)
                End If
            End If
        End With
        Return exo
    End Function


End Module
