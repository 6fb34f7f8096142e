Public Class ComboItem

    ''' <summary>
    ''' Returns the BindingObject of a ComboItem(Of T) tag. A Nothing tag logs a warning and yields
    ''' the default of T, e.g. 0 for Integer.
    ''' </summary>
    Public Shared Function ExtractObject(Of T)(ByVal tag As Object, ByVal logger As AdvancedLogger) As T
        Dim result As T = Nothing
        Try
            If tag Is Nothing Then
                logger.LogWarning("Attempting to extract combo item object from a tag refereces Nothing.")
                Return result
            End If

            Dim c As ComboItem(Of T) = CType(tag, ComboItem(Of T))
            result = c.BindingObject
            Return result
        Catch ex As InvalidCastException
            Dim t1 As Type = tag.GetType
            Dim t2 As Type = GetType(ComboItem(Of T))
            logger.LogWarning(String.Format("First-chance combo item casting failed: actual - {0} requested - {1} ({2})", t1.ToString, t2.ToString, ex.Message))

            ' if that fails, try to just cast object to Object of T (this help explicit Nothing values passed as parameters, for instance RaiseEvent MyEvent(Me, Nothing)
            Try
                result = CType(tag, T)
                Return result
            Catch ex2 As Exception
                logger.LogWarning(String.Format("Second-chance combo item casting failed: actual - {0} requested - {1} ({2})", tag.GetType.ToString, GetType(T).ToString, ex2.Message))
                ' The third attempt runs only for tags whose type name contains ComboItem:
                ' BindingObject is read late bound, then converted to T.
                If t1.Name.Contains("ComboItem") Then
                    ' we can still do something about this: first, extract a value of the correct T type if possible and don't throw exceptions
                    Try
                        Dim o = CType(tag, Object).BindingObject
                        Dim c = CType(o, T)
                        logger.LogWarning(String.Format("Mismatching combo item definition: expecting a ""{0}"" while the actual type is ""{1}"". The code was able to convert the value successfully ({2}[{3}] => {4}[{5}]).", t2.ToString, t1.ToString, o.ToString, o.GetType.ToString, c.ToString, c.GetType.ToString))
                        Return c
                    Catch ex3 As Exception
                        logger.LogWarning(String.Format("Third-chance combo item casting failed: actual - {0} requested - {1} ({2})", tag.GetType.ToString, GetType(T).ToString, ex3.Message))
                        ' If every attempt fails, the caller gets the last exception.
                        Throw ex3
                    End Try
                Else
                    Throw ex2
                End If
            End Try
        End Try
        Return result
    End Function

End Class
