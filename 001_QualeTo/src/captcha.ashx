<%@ WebHandler Class="QualeTo.captcha" %>
