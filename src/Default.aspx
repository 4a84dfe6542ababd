<%@ Page %>
Home page, no SSL needed.
