<%@ WebHandler Class="QualeTo.uploadrd" %>
