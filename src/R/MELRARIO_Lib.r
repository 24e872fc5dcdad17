# MELRARIO_Lib.r: what the screens share: settings, log, dates, station series, station map.

# Reads a settings file of name = "value" lines; returns the values as a named list.
read.settings <- function(file, names) {
  readRenviron(file)
  sapply(names, Sys.getenv, simplify = FALSE)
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

# Dates written yyyy-mm-dd or yyyy-mm-dd HH:MM(:SS), in UTC.
as.date.time <- function(x) {
  as.POSIXct(as.character(x), tz = "UTC",
             tryFormats = c("%Y-%m-%d %H:%M:%S", "%Y-%m-%d %H:%M", "%Y-%m-%d"))
}

read.table.sep <- function(file, sep) {
  read.table(file, header = TRUE, sep = sep, stringsAsFactors = FALSE, check.names = FALSE,
             na.strings = c("NA", ""), strip.white = TRUE)
}

# Station series: one file per station in inputDir, named after the station. Pattern (wildcards
# * and ?) selects the files, else every .csv file; StationName "all" keeps every station.
# Returns a named list of data frames (Date, Value) sorted by date.
read.stations <- function(inputDir, pattern, station, column, sep) {
  files <- list.files(inputDir, full.names = TRUE)
  selector <- if (pattern == "") "\\.csv$" else glob2rx(pattern)
  files <- files[grepl(selector, basename(files), ignore.case = TRUE)]
  names(files) <- tools::file_path_sans_ext(basename(files))
  if (station != "all" && station != "") files <- files[names(files) == station]
  if (length(files) == 0) stop("No station file found in ", inputDir)
  lapply(files, function(file) {
    data <- read.table.sep(file, sep)
    if (!column %in% names(data)) stop("Column '", column, "' not found in ", file)
    series <- data.frame(Date = as.date.time(data[[1]]), Value = as.numeric(data[[column]]))
    series[order(series$Date), ]
  })
}

# Station coordinates: a table with the columns name, X, Y, Z.
read.coordinates <- function(file, sep) {
  coords <- read.table.sep(file, sep)
  names(coords)[1:4] <- c("name", "X", "Y", "Z")
  coords
}

# A period's value: fun of its values (by default their total for precipitation, their mean for
# the other types); missing (NA) where all its values are missing.
period.value <- function(type, fun = if (type == "Precipitation") sum else mean) {
  function(v) if (all(is.na(v))) NA else fun(v, na.rm = TRUE)
}

# Yearly values of a series: totals for precipitation, means for the other types.
yearly.values <- function(series, type) {
  year <- as.integer(format(series$Date, "%Y"))
  values <- tapply(series$Value, year, period.value(type))
  data.frame(Year = as.integer(names(values)), Value = as.vector(values))
}

# Station map: the stations over the shapefile's outline, each labelled with its value.
station.map <- function(coords, shape_file, values, title) {
  coords <- coords[coords$name %in% names(values), ]
  label <- values[coords$name]
  if (shape_file != "") {
    shape <- rgdal::readOGR(shape_file, verbose = FALSE)
    sp::plot(shape, main = title)
    points(coords$X, coords$Y, pch = 19)
  } else {
    plot(coords$X, coords$Y, pch = 19, main = title, xlab = "X", ylab = "Y", asp = 1)
  }
  text(coords$X, coords$Y, paste(coords$name, label, sep = "\n"), pos = 3, cex = 0.7)
}
