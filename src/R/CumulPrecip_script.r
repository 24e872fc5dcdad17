# Cumulative precipitation screen: running sum of each station's precipitation between two dates.
# Settings: Cumul_Precipi.Renviron. Log: log_file.

source("MELRARIO_Lib.r")
s <- read.settings("Cumul_Precipi.Renviron",
                   c("log_file", "inputDir", "outputDir", "StationName", "Pattern", "Date_Start",
                     "Date_End", "sep.data", "Column_Data", "Unit_Data", "Time_Interval"))
write.log <- log.writer(s$log_file)

run.process(write.log, {
  stations <- read.stations(s$inputDir, s$Pattern, s$StationName, s$Column_Data, s$sep.data)
  all.dates <- do.call(c, lapply(stations, function(x) x$Date))
  start <- if (s$Date_Start == "") min(all.dates) else as.date.time(s$Date_Start)
  end <- if (s$Date_End == "") max(all.dates) else as.date.time(s$Date_End)
  if (start > end) stop("The start date ", s$Date_Start, " is after the end date ", s$Date_End)

  cumulative <- NULL
  for (name in names(stations)) {
    series <- stations[[name]]
    series <- series[series$Date >= start & series$Date <= end, ]
    missing <- sum(is.na(series$Value))
    series$Value[is.na(series$Value)] <- 0
    series[[name]] <- cumsum(series$Value)
    series$Value <- NULL
    cumulative <- if (is.null(cumulative)) series else merge(cumulative, series, by = "Date", all = TRUE)
    write.log(name, ": total ", round(sum(series[[name]][nrow(series)]), 3), " ", s$Unit_Data,
              ", ", missing, " missing value(s) counted as zero")
  }
  if (nrow(cumulative) == 0) stop("No value between ", format(start), " and ", format(end))

  pdf(file.path(s$outputDir, "Cumul_Precip.pdf"))
  matplot(cumulative$Date, cumulative[-1], type = "l", lty = 1, col = seq_along(stations),
          xaxt = "n", xlab = "Date", ylab = paste0("Cumulative ", s$Column_Data, " [", s$Unit_Data, "]"))
  axis.POSIXct(1, cumulative$Date)
  legend("topleft", names(stations), lty = 1, col = seq_along(stations))
  dev.off()
  cumulative$Date <- format(cumulative$Date)
  write.table(cumulative, file.path(s$outputDir, "Cumul_Precip.csv"), sep = s$sep.data,
              row.names = FALSE, quote = FALSE)
  write.log("Cumulative series written in ", s$outputDir)
})
