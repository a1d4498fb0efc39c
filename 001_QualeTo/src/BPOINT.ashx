<%@ WebHandler Class="QualeTo.BPOINT" %>
