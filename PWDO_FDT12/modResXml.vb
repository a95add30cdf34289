Module modResXml

    ''' <summary>
    ''' Returns the first entry whose key matches, or defval if none does. entryavailable tells the
    ''' two apart, because a stored value may equal defval.
    ''' </summary>
    Public Function GetEntry(ByVal resxml As System.Resources.ResXResourceReader, _
                          ByVal key As String, Optional ByVal defval As Object = Nothing, _
                          Optional ByRef entryavailable As Boolean = False) As Object

        Dim dic As DictionaryEntry
        'define a new Dictionary enumerator
        Dim myEnumerator As System.Collections.IDictionaryEnumerator

        'instantiate the enumerator with the Dictionary object
        myEnumerator = resxml.GetEnumerator

        'loops through each entry in the dictionary. 
        'the MoveNext() method returns false when there are no
        'more elements in the Dictionary
        Do While (myEnumerator.MoveNext())

            'Current returns entry as a DictionaryEntry object
            dic = CType(myEnumerator.Current, DictionaryEntry)

            ' Key is typed Object, so this comparison is late bound and compiles only with Option
            ' Strict Off.
            If dic.Key = key Then
                entryavailable = True
                Return dic.Value
            End If
        Loop

        'enumeration finished, nothing found -> return default
        entryavailable = False
        Return defval

    End Function

End Module
