// Site-wide script.
