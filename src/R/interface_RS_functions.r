# interface_RS_functions.r: settings and datasets shared by the data spatialization, shapefile to
# coordinates and IDF screens.

# A setting whose value is an R expression (c(...), numbers, NULL...), taken from the settings
# file's own line text.
read.expression <- function(file, name) {
  lines <- readLines(file, warn = FALSE)
  line <- lines[trimws(sub("=.*", "", lines)) == name][1]
  if (is.na(line)) stop("Setting ", name, " not found in ", file)
  eval(parse(text = trimws(sub("^[^=]*=", "", line))))
}
