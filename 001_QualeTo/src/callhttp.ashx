<%@ WebHandler Class="QualeTo.callhttp" %>
