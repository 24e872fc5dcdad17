# Data aggregation screen: aggregates a time series into consecutive blocks of time.step hours.
# Settings: aggregationi.Renviron (written by DataAggregationViewModel). Log: outputDir/aggregation.log

readRenviron("aggregationi.Renviron")
fName.data <- Sys.getenv("fName.data")
time.step <- Sys.getenv("time.step")
aggregation.method <- Sys.getenv("aggregation.method")
sep.data <- Sys.getenv("sep.data")
outputDir <- Sys.getenv("outputDir")
outputName <- Sys.getenv("outputName")

log.file <- file.path(outputDir, "aggregation.log")
write.log <- function(...) cat(..., "\n", file = log.file, append = TRUE, sep = "")

tryCatch({
  step <- suppressWarnings(as.numeric(time.step))
  if (is.na(step) || step <= 0) stop("The time step must be a positive number of hours: '", time.step, "'")
  fun <- switch(aggregation.method, Mean = mean, Median = median, StandardDeviation = sd,
                Maximum = max, Minimum = min, Sum = sum,
                stop("Unknown aggregation method: ", aggregation.method))

  data <- read.table(fName.data, header = TRUE, sep = sep.data, stringsAsFactors = FALSE,
                     check.names = FALSE, na.strings = c("NA", ""))
  dates <- as.POSIXct(data[[1]], tz = "UTC",
                      tryFormats = c("%Y-%m-%d %H:%M:%S", "%Y-%m-%d %H:%M", "%Y-%m-%d"))
  write.log("Series read: ", nrow(data), " rows, ", ncol(data) - 1, " value column(s) from ", fName.data)

  # Block of each row: whole multiples of the time step counted from the first date.
  start <- min(dates)
  block <- floor(as.numeric(difftime(dates, start, units = "hours")) / step)
  blocks <- sort(unique(block))
  statistic <- function(v) {
    v <- v[!is.na(v)]
    if (length(v) == 0) NA else fun(v)
  }
  out <- data.frame(Date = format(start + blocks * step * 3600, "%Y-%m-%d %H:%M"),
                    check.names = FALSE)
  for (column in names(data)[-1]) {
    out[[column]] <- sapply(blocks, function(b) statistic(data[[column]][block == b]))
  }
  write.log(aggregation.method, " over ", step, " h: ", length(blocks), " blocks")

  write.table(out, file.path(outputDir, outputName), sep = sep.data, row.names = FALSE, quote = FALSE)
  write.log("Output written: ", file.path(outputDir, outputName))
  write.log("PROCESS COMPLETED")
}, error = function(e) {
  write.log("ERROR: ", conditionMessage(e))
  write.log("PROCESS STOPPED")
  quit(status = 1)
})
