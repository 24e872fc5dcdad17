# DF_functions_data_repair.r: the data filling screen's stations, series and repair.

# The station table that the screen writes (DataSet.WriteXml): the selected rows' name, X, Y and
# Z, the columns that follow Selected as in the stations file.
read.selected.stations <- function(file) {
  table <- XML::xmlToDataFrame(file, stringsAsFactors = FALSE)
  table <- table[tolower(table$Selected) == "true", , drop = FALSE]
  if (nrow(table) == 0) stop("No station selected")
  data.frame(name = table[[2]], X = as.numeric(table[[3]]), Y = as.numeric(table[[4]]),
             Z = if (ncol(table) >= 5) as.numeric(table[[5]]) else NA_real_, stringsAsFactors = FALSE)
}

# A station's series: inputDir/<name>.csv, ";"-separated with a header row, the date first and
# the values in the second column, named by their variable (as in kBoundary).
read.station.file <- function(inputDir, name) {
  file <- file.path(inputDir, paste0(name, ".csv"))
  if (!file.exists(file)) stop("No series file for station ", name, ": ", file)
  data <- read.table(file, header = TRUE, sep = ";", stringsAsFactors = FALSE, na.strings = c("NA", ""))
  dates <- as.POSIXct(data[[1]], tz = "UTC", tryFormats = c("%Y-%m-%d %H:%M:%S", "%Y-%m-%d %H:%M", "%Y-%m-%d"))
  series <- data.frame(Date = dates, as.numeric(data[[2]]))
  names(series)[2] <- name
  attr(series, "variable") <- names(data)[2]
  series
}

# Replaces each flagged value (errors: one column per station) by the mean of the k nearest
# stations of the same variable that hold a valid value at that date, weighted by 1/distance;
# NA where there is none.
repair.values <- function(values, errors, stations, variables, k) {
  distances <- as.matrix(dist(stations[, c("X", "Y")]))
  repaired <- values
  for (i in seq_len(ncol(values))) {
    neighbours <- order(distances[i, ])
    neighbours <- neighbours[neighbours != i & variables[neighbours] == variables[i]]
    for (t in which(errors[, i])) {
      used <- head(neighbours[!errors[t, neighbours]], k)
      weights <- 1 / distances[i, used]
      repaired[t, i] <- if (length(used) == 0) NA else sum(weights * values[t, used]) / sum(weights)
    }
  }
  repaired
}
