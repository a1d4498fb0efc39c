<%@ WebHandler Class="QualeTo.dbsms" %>
