<%@ Page AutoEventWireup="false" Inherits="QualeTo.test" %>
