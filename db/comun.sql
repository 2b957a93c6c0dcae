/* The common database (alias RENNOLIN). */
