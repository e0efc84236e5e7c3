Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace _engine.Controllers
''' <summary>
''' Returns a fixed description of the API as JSON: a list of endpoint entries plus notes on
''' authentication, rate limits, pagination, filtering and status codes. Nothing is read from
''' configuration or checked against the real routes, and only the project argument changes the
''' output. When an endpoint changes, this text must be edited by hand. The method makes no
''' ValidateAPI call and reads nothing from the request beyond the project argument.
''' </summary>
Public Class HelpController
    Inherits ApiController

    ' GET /{project}/api/help - returns API schema/documentation
    Public Function GetValues(project As String) As IHttpActionResult
        ' Each entry is a Dictionary with the keys method, path, description, required_fields and
        ' optional_params, and only the first entry also carries example. The project name is
        ' spliced into every path, e.g. project "hq" gives "/hq/api/Employee".
        Dim aEndpoints As New ArrayList

        ' Employee endpoints
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Employee"},
            {"description", "List all employees"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {"limit", "offset", "Any column name for filtering"}},
            {"example", "GET /" & project & "/api/Employee?limit=50&offset=0&department=IT"}
        })
        ' The {id} in the path is literal text for readers, not a value filled in here. The empty
        ' string arrays still serialize as [] rather than being left out.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Employee/{id}"},
            {"description", "Get a single employee by ID"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })
        ' "firstname OR lastname" is a single prose entry, not two field names. A client that
        ' treats each array item as a column name would have to handle it specially.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Employee"},
            {"description", "Add a new employee"},
            {"required_fields", New String() {"firstname OR lastname"}},
            {"optional_params", New String() {"Any column name as form field"}}
        })
        ' "At least one field" is also prose, and every PUT entry uses it in place of a field
        ' list.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "PUT"},
            {"path", "/" & project & "/api/Employee/{id}"},
            {"description", "Update an existing employee"},
            {"required_fields", New String() {"At least one field"}},
            {"optional_params", New String() {}}
        })
        ' DELETE entries need nothing beyond the route id, so both arrays are empty.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "DELETE"},
            {"path", "/" & project & "/api/Employee/{id}"},
            {"description", "Delete an employee"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' Desk endpoints
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Desk"},
            {"description", "List all desks"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {"limit", "offset", "Any column name for filtering"}}
        })
        ' The Desk entries repeat the Employee pattern, and only the resource name, descriptions
        ' and the POST required field change.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Desk/{id}"},
            {"description", "Get a single desk by ID"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })
        ' Unlike the employee entry, the required field here is a real column name, deskname.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Desk"},
            {"description", "Add a new desk"},
            {"required_fields", New String() {"deskname"}},
            {"optional_params", New String() {"Any column name as form field"}}
        })
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "PUT"},
            {"path", "/" & project & "/api/Desk/{id}"},
            {"description", "Update an existing desk"},
            {"required_fields", New String() {"At least one field"}},
            {"optional_params", New String() {}}
        })
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "DELETE"},
            {"path", "/" & project & "/api/Desk/{id}"},
            {"description", "Delete a desk"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' Asset endpoints
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Asset"},
            {"description", "List all assets"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {"limit", "offset", "Any column name for filtering"}}
        })
        ' The Asset entries follow the same five-entry pattern, and the required POST field is
        ' name.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Asset/{id}"},
            {"description", "Get a single asset by ID"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Asset"},
            {"description", "Add a new asset"},
            {"required_fields", New String() {"name"}},
            {"optional_params", New String() {"Any column name as form field"}}
        })
        ' The PUT entries for every resource are identical apart from path and description.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "PUT"},
            {"path", "/" & project & "/api/Asset/{id}"},
            {"description", "Update an existing asset"},
            {"required_fields", New String() {"At least one field"}},
            {"optional_params", New String() {}}
        })
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "DELETE"},
            {"path", "/" & project & "/api/Asset/{id}"},
            {"description", "Delete an asset"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' Booking endpoints
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Booking"},
            {"description", "List all bookings"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {"limit", "offset", "Any column name for filtering"}}
        })
        ' For single-record GETs, the pagination note below says lookups by id return a bare array
        ' rather than the {data, total, limit, offset} wrapper.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/Booking/{id}"},
            {"description", "Get a single booking by ID"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })
        ' The doubled quotes inside the VB string become single quote characters, so clients see
        ' the error form [{"error": "..."}] literally. bookingtype is the only optional parameter
        ' listed.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Booking"},
            {"description", "Add a new booking. Checked like the booking form: booking rules, conflicts with other bookings and recurring series. A rejected booking returns [{""error"": ""...""}]"},
            {"required_fields", New String() {"starttime", "endtime", "desk_id", "employee_id"}},
            {"optional_params", New String() {"bookingtype"}}
        })
        ' Uses the same escaping as the POST entry. The description names which changed fields
        ' (times, desk, employee, recurrence) go through the booking checks.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "PUT"},
            {"path", "/" & project & "/api/Booking/{id}"},
            {"description", "Update an existing booking. Changes to times, desk, employee or recurrence are checked like the booking form (rejected changes return [{""error"": ""...""}])"},
            {"required_fields", New String() {"At least one field"}},
            {"optional_params", New String() {}}
        })
        ' Unlike POST and PUT, the booking delete description mentions no checks.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "DELETE"},
            {"path", "/" & project & "/api/Booking/{id}"},
            {"description", "Delete a booking"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' Import and Sync endpoints
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Import/{type}"},
            {"description", "Bulk import records from CSV. Type: employees, assets, or desks"},
            {"required_fields", New String() {"CSV file as multipart form data"}},
            {"optional_params", New String() {}}
        })
        ' The four type values listed match the cases SyncController.PostValues accepts:
        ' employees, assets, desks and run.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/Sync/{type}"},
            {"description", "Sync records from AD/LDAP. Type: employees, assets, desks, or run"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' Presence endpoint
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "GET"},
            {"path", "/" & project & "/api/presence"},
            {"description", "Get Teams presence data for all employees"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {"diag=1 for diagnostic mode"}}
        })
        ' This path matches the "refresh" action of PresenceController.PostValues, which queues
        ' the work and returns at once.
        aEndpoints.Add(New Dictionary(Of String, Object) From {
            {"method", "POST"},
            {"path", "/" & project & "/api/presence/refresh"},
            {"description", "Trigger a presence data refresh"},
            {"required_fields", New String() {}},
            {"optional_params", New String() {}}
        })

        ' The root object wraps aEndpoints together with the shared notes, and the nested
        ' dictionaries serialize as JSON objects. The rate limit reads as 60 requests per
        ' 60-second window, about one request a second on average. Pagination says limit defaults
        ' to 1000 and is capped at 10000. The status codes use string keys such as "200" so they
        ' can be object keys. These values are text only: this method enforces none of them, so
        ' they must be kept in step by hand.
        Return Ok(New Dictionary(Of String, Object) From {
            {"api_version", "5.0"},
            {"authentication", New Dictionary(Of String, Object) From {
                {"methods", New String() {"Authorization: Bearer <apikey> (header)", "apikey=<key> (form field)", "apikey=<key> (query string)"}},
                {"note", "Authorization header is the recommended method. Query string and form field are supported for backwards compatibility."}
            }},
            {"rate_limit", New Dictionary(Of String, Object) From {
                {"max_requests", 60},
                {"window_seconds", 60},
                {"note", "Returns HTTP 429 when exceeded."}
            }},
            {"pagination", New Dictionary(Of String, Object) From {
                {"default_limit", 1000},
                {"max_limit", 10000},
                {"params", New String() {"limit", "offset"}},
                {"note", "List endpoints return {data: [...], total: N, limit: N, offset: N}. Single-record lookups return an array."}
            }},
            {"filtering", New Dictionary(Of String, Object) From {
                {"note", "Pass any column name as a query parameter for exact-match filtering on GET list endpoints."},
                {"example", "GET /" & project & "/api/Employee?department=IT&floor_id=5"}
            }},
            {"status_codes", New Dictionary(Of String, Object) From {
                {"200", "Success"},
                {"400", "Bad Request — missing required fields or invalid input"},
                {"401", "Unauthorized — invalid API key"},
                {"403", "Forbidden — project is locked"},
                {"404", "Not Found — project or record ID not found"},
                {"429", "Too Many Requests — rate limit exceeded"}
            }},
            {"endpoints", aEndpoints}
        })

    End Function

End Class
End Namespace
