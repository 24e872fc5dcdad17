# Data filling screen: the missing and out-of-bound values of the selected stations' series
# repaired from their nearest selected neighbours, written as a dataset.
# Settings: DF.Renviron. Log: log_file.

source("DF_functions_interface_RS.r")
source("DF_functions_preliminary_analysis.r")
source("DF_functions_data_repair.r")
settings.file <- "DF.Renviron"
readRenviron(settings.file)
outputDir <- Sys.getenv("outputDir")
write.log <- log.writer(Sys.getenv("log_file"))

run.process(write.log, {
  stations <- read.selected.stations("selected_stations.xml")
  write.log("Selected stations: ", paste(stations$name, collapse = ", "))
  series <- lapply(stations$name, read.station.file, inputDir = Sys.getenv("inputDir"))
  variables <- sapply(series, attr, "variable")
  values <- select.period(Reduce(function(a, b) merge(a, b, by = "Date", all = TRUE), series),
                          read.expression(settings.file, "date.start"), read.expression(settings.file, "date.end"))
  bounds <- read.expression(settings.file, "kBoundary")
  measured <- as.matrix(values[-1])
  # The preliminary analysis: missing values and values outside their variable's bounds.
  errors <- sapply(seq_along(variables), function(i)
    value.errors(measured[, i], if (variables[i] %in% names(bounds)) bounds[[variables[i]]] else c(-Inf, Inf)))
  errors <- matrix(errors, nrow = nrow(values))
  repaired <- repair.values(measured, errors, stations, variables, read.expression(settings.file, "kNneighbors"))
  reports <- as.logical(read.expression(settings.file, "kGenerateReports"))
  for (i in seq_along(variables)) {
    missing <- sum(is.na(measured[, i]))
    summary <- paste0(stations$name[i], " (", variables[i], "): ", sum(errors[, i]), " values repaired (",
                      missing, " missing, ", sum(errors[, i]) - missing, " out of bounds), ",
                      sum(is.na(repaired[, i])), " left missing")
    write.log(summary)
    if (reports) writeLines(c(summary, paste(format(values$Date[errors[, i]], "%Y-%m-%d %H:%M"), measured[errors[, i], i],
                                             "->", repaired[errors[, i], i])),
                            file.path(outputDir, paste0(stations$name[i], "_report.txt")))
  }
  values[-1] <- repaired
  dataset <- list(stations = stations, values = values,
                  series = data.frame(station = stations$name, sensor = variables, unit = "", interpolation = "none",
                                      stringsAsFactors = FALSE))
  write.dataset(file.path(outputDir, Sys.getenv("fName.dataset")), dataset)
  write.log("Dataset written: ", file.path(outputDir, Sys.getenv("fName.dataset")))
})
