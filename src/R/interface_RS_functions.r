# interface_RS_functions.r: settings, log and datasets shared by the data spatialization, data
# filling, shapefile to coordinates and IDF screens.

# A setting whose value is an R expression (c(...), numbers, NULL...), taken from the settings
# file's own line text.
read.expression <- function(file, name) {
  lines <- readLines(file, warn = FALSE)
  line <- lines[trimws(sub("=.*", "", lines)) == name][1]
  if (is.na(line)) stop("Setting ", name, " not found in ", file)
  eval(parse(text = trimws(sub("^[^=]*=", "", line))))
}

# Returns a function that appends one line to the log.
log.writer <- function(log.file) {
  function(...) cat(..., "\n", file = log.file, append = TRUE, sep = "")
}

# Evaluates the job; on an error logs its message and PROCESS STOPPED and ends R with status 1.
run.process <- function(write.log, job) {
  tryCatch({
    job
    write.log("PROCESS COMPLETED")
  }, error = function(e) {
    write.log("ERROR: ", conditionMessage(e))
    write.log("PROCESS STOPPED")
    quit(status = 1)
  })
}

# A dataset is a list of stations (name, X, Y, Z), series (station, sensor, unit, interpolation)
# and values (Date, then one column per series in the order of series). On disk: name.dsx, an XML
# file of <station> elements holding their <series> elements, and name.dst beside it, the values
# as a ";"-separated table (dates yyyy-mm-dd HH:MM, then the series in the .dsx's order).
read.dataset <- function(file) {
  doc <- XML::xmlParse(file)
  attribute <- function(nodes, name) as.character(sapply(nodes, XML::xmlGetAttr, name, NA))
  stations <- XML::getNodeSet(doc, "/dataset/station")
  series <- XML::getNodeSet(doc, "/dataset/station/series")
  owners <- lapply(series, XML::xmlParent)
  values <- read.table(sub("\\.dsx$", ".dst", file, ignore.case = TRUE), header = TRUE, sep = ";",
                       check.names = FALSE, na.strings = c("NA", ""), stringsAsFactors = FALSE)
  values[[1]] <- as.POSIXct(values[[1]], tz = "UTC", format = "%Y-%m-%d %H:%M")
  names(values)[1] <- "Date"
  list(stations = data.frame(name = attribute(stations, "name"), X = as.numeric(attribute(stations, "X")),
                             Y = as.numeric(attribute(stations, "Y")), Z = as.numeric(attribute(stations, "Z")),
                             stringsAsFactors = FALSE),
       series = data.frame(station = attribute(owners, "name"), sensor = attribute(series, "sensor"),
                           unit = attribute(series, "unit"), interpolation = attribute(series, "interpolation"),
                           stringsAsFactors = FALSE),
       values = values)
}

# Writes a dataset as .dsx + .dst, or, for a .csv file, the values as that CSV and the stations
# with their series (one row per column of the CSV) as the .txt beside it.
write.dataset <- function(file, dataset) {
  at <- match(dataset$series$station, dataset$stations$name)
  order <- order(at)
  series <- dataset$series[order, ]
  values <- dataset$values[, c(1, order + 1)]
  names(values) <- c("Date", paste(series$station, series$sensor, sep = "."))
  values$Date <- format(values$Date, "%Y-%m-%d %H:%M")
  if (grepl("\\.csv$", file, ignore.case = TRUE)) {
    write.table(values, file, sep = ";", row.names = FALSE, quote = FALSE)
    write.table(cbind(series["station"], dataset$stations[at[order], c("X", "Y", "Z")], series[-1]),
                sub("\\.csv$", ".txt", file, ignore.case = TRUE), sep = ";", row.names = FALSE, quote = FALSE)
    return(invisible())
  }
  doc <- XML::newXMLDoc()
  root <- XML::newXMLNode("dataset", doc = doc)
  for (i in seq_len(nrow(dataset$stations))) {
    station <- dataset$stations[i, ]
    node <- XML::newXMLNode("station", parent = root, attrs = c(name = station$name, X = station$X,
                                                                  Y = station$Y, Z = station$Z))
    for (j in which(series$station == station$name))
      XML::newXMLNode("series", parent = node, attrs = c(sensor = series$sensor[j], unit = series$unit[j],
                                                          interpolation = series$interpolation[j]))
  }
  XML::saveXML(doc, file)
  write.table(values, sub("\\.dsx$", ".dst", file, ignore.case = TRUE), sep = ";", row.names = FALSE,
              quote = FALSE, na = "")
}
