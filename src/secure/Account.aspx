<%@ Page %>
Account page, secure by its path.
