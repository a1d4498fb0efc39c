<%@ WebHandler Class="QualeTo.isready" %>
