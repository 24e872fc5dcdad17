# Statistical analysis screen: per station statistics, monthly, seasonal and yearly values.
# Settings: Statistical_Analysisi.Renviron. Log: outputDir/Statistical_Analysis.log

source("MELRARIO_Lib.r")
s <- read.settings("Statistical_Analysisi.Renviron",
                   c("inputDir", "outputDir", "sep.data", "coord_file", "shape_file", "StationName",
                     "Pattern", "Type_Data", "Column_Data", "Unit_Data", "Time_Interval", "North_South"))
write.log <- log.writer(file.path(s$outputDir, "Statistical_Analysis.log"))

run.process(write.log, {
  stations <- read.stations(s$inputDir, s$Pattern, s$StationName, s$Column_Data, s$sep.data)
  write.log("Stations read: ", paste(names(stations), collapse = ", "))
  fun <- period.value(s$Type_Data)
  seasons <- if (s$North_South == "South") c("Summer", "Autumn", "Winter", "Spring") else
    c("Winter", "Spring", "Summer", "Autumn")
  season.of.month <- seasons[c(1, 1, 2, 2, 2, 3, 3, 3, 4, 4, 4, 1)]

  # Mean over the years of the values aggregated by group within each year.
  regime <- function(series, group, levels) {
    year <- format(series$Date, "%Y")
    per.year <- tapply(series$Value, list(year, factor(group, levels)), fun)
    round(colMeans(per.year, na.rm = TRUE), 4)
  }

  statistics <- NULL; monthly <- NULL; seasonal <- NULL; yearly <- NULL
  pdf(file.path(s$outputDir, "Statistical_Analysis.pdf"))
  for (name in names(stations)) {
    series <- stations[[name]]
    v <- series$Value
    q <- quantile(v, c(0, 0.25, 0.5, 0.75, 1), na.rm = TRUE)
    statistics <- rbind(statistics, data.frame(
      Station = name, Values = sum(!is.na(v)), Missing = sum(is.na(v)),
      Start = format(min(series$Date)), End = format(max(series$Date)),
      Mean = mean(v, na.rm = TRUE), SD = sd(v, na.rm = TRUE), Min = q[[1]], Q25 = q[[2]],
      Median = q[[3]], Q75 = q[[4]], Max = q[[5]]))
    month <- as.integer(format(series$Date, "%m"))
    m <- regime(series, month.abb[month], month.abb)
    monthly <- rbind(monthly, data.frame(Station = name, t(m)))
    seasonal <- rbind(seasonal, data.frame(Station = name, t(regime(series, season.of.month[month], seasons))))
    y <- yearly.values(series, s$Type_Data)
    yearly <- rbind(yearly, data.frame(Station = name, y))

    ylab <- paste0(s$Column_Data, " [", s$Unit_Data, "]")
    plot(series$Date, v, type = "l", main = name, xlab = "Date", ylab = ylab)
    barplot(m, main = paste(name, "- monthly regime"), ylab = ylab)
    barplot(y$Value, names.arg = y$Year, main = paste(name, "- yearly values"), ylab = ylab)
    write.log(name, ": ", sum(!is.na(v)), " values, ", sum(is.na(v)), " missing, mean ", round(mean(v, na.rm = TRUE), 3))
  }
  if (s$coord_file != "") {
    coords <- read.coordinates(s$coord_file, s$sep.data)
    station.map(coords, s$shape_file, setNames(round(statistics$Mean, 2), statistics$Station),
                paste("Mean", s$Column_Data, "[", s$Unit_Data, "]"))
  }
  dev.off()
  out <- function(table, file) write.table(table, file.path(s$outputDir, file), sep = s$sep.data,
                                           row.names = FALSE, quote = FALSE)
  out(statistics, "Statistics.csv")
  out(monthly, "Monthly_Values.csv")
  out(seasonal, "Seasonal_Values.csv")
  out(yearly, "Yearly_Values.csv")
  write.log("Tables and plots written in ", s$outputDir)
})
