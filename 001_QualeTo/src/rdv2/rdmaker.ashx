<%@ WebHandler Class="QualeTo.rdv2.rdmaker" %>
