Namespace Core

REM Standard error messages
Public Class StandardError
    REM Unhandled error
    Public Const UnhandledError As String = "ERROR"

    REM Error while saving data to database
    Public Const PostDataError As String = "Error while saving data to database"

    REM Error while loading data from database
    Public Const FillDataSetError As String = "Error while loading data from database"

    REM Several fields have been left empty (the "{0}" will be replaced 
    REM by the list of field titles)
    Public Const RequiredFieldValidationError As String = "Validation error. The following fields must be filled in before saving the form: {0}"

    REM One or more fields contain invalid values (in this field there's 
    REM no shortened version - the message is identical to the one stored in
    REM the database)
    Public Const IvalidValueValidationError As String = "Validation error. The following fields have the invalid values: {0}"

    REM Non-unique values in the given fields prevent the form
    REM from being saved
    Public Const NonUniqueFieldValidationError As String = "Validation error. The following field or field combination has non-unique values: {0}"

    REM Values out of range (too large)
    Public Const OversizedValueValidationError As String = "Validation error. The following fields values are out of range: {0}"

    REM If there's no permission, we need to display this message
    REM on the top of the page (just for the sake of information)
    REM and provide the user with some means of escaping to the previous
    REM page (or somewhere else)

    REM "Access denied" reason
    Public Const AccessDeniedError As String = "You don't have access permission to this function. Press Continue button to continue."

    REM Sequential value is out of range (usually applies to special cases
    REM such as purchase item sequential numbers)
    Public Const OutOfRangeError As String = "Validation error. The following fields values are out of range: {0}"
End Class
End Namespace
