Namespace bdVelsaNor
End Namespace
