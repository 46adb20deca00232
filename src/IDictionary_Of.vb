' Adds lookup helpers to any IDictionary. GetOrAdd returns the stored value for a key, or else
' creates, stores and returns one. The two GetValueOrDefault overloads return the value type's
' default instead of throwing when a key is absent.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices

<HideModuleName()>
Public Module IDictionary_Of

    <Extension()>
    Function GetOrAdd(Of TKey, TValue)(thisDictionary As IDictionary(Of TKey, TValue), key As TKey, valueFactory As Func(Of TKey, TValue)) As TValue
        If key Is Nothing Then Throw New ArgumentNullException("key")
        If valueFactory Is Nothing Then Throw New ArgumentNullException("valueFactory")

        Dim value As TValue
        ' A ConcurrentDictionary uses its own GetOrAdd; the lookup-then-add steps below serve all
        ' other dictionaries.
        Dim concurrent = TryCast(thisDictionary, ConcurrentDictionary(Of TKey, TValue))
        If concurrent IsNot Nothing Then
            Return concurrent.GetOrAdd(key, valueFactory)
        End If

        If thisDictionary.TryGetValue(key, value) Then
            Return value
        End If

        value = valueFactory(key)
        thisDictionary.Add(key, value)
        Return value
    End Function

    <Extension()>
    Public Function GetValueOrDefault(Of TKey, TValue)(thisDictionary As IDictionary(Of TKey, TValue), key As TKey) As TValue
        Dim value As TValue
        ' TryGetValue leaves value at Nothing (0 for numbers) on a miss, so a missing key and a
        ' stored default value look the same.
        thisDictionary.TryGetValue(key, value)
        Return value
    End Function

    <Extension()>
    Public Function GetValueOrDefault(Of TKey As Structure, TValue)(thisDictionary As IDictionary(Of TKey, TValue), key As TKey?) As TValue
        Dim value As TValue
        ' A null key skips the lookup and yields the default value.
        If key.HasValue Then thisDictionary.TryGetValue(key.Value, value)
        Return value
    End Function

End Module
