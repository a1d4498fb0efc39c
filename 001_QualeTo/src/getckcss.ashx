<%@ WebHandler Class="QualeTo.getckcss" %>
