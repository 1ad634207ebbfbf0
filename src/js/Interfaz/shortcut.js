// Placeholder for the site's shortcut script, which forms/dis/evento_.aspx includes but never calls.
